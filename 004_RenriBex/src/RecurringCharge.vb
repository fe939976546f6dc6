' Holds a recurring charge and the credit allocations that belong to it, plus a smaller model with
' only the fields needed when a charge is set up at move-in. Every property is a plain getter and
' setter with no checks, so values such as amounts, frequencies and date ranges are accepted as
' given. A charge is tied to its owner by EntityType together with EntityKeyID, and to a unit by
' UnitID. Each CreditAllocation points back to its charge through RecurringChargeID, which is kept
' apart from its place in the CreditAllocations list.
Imports System.Data.Common
Imports System.Text.Json.Serialization

Public Class RecurringCharge

    Private _RecurringChargeID As Integer
    Public Property RecurringChargeID() As Integer
        Get
            Return _RecurringChargeID
        End Get
        Set
            _RecurringChargeID = Value
        End Set
    End Property

    ''' <summary>
    ''' EntityType and EntityKeyID only make sense as a pair: the type says what kind of record the
    ''' key refers to. Nothing here checks that the two agree.
    ''' </summary>
    Private _EntityType As String
    Public Property EntityType() As String
        Get
            Return _EntityType
        End Get
        Set
            _EntityType = Value
        End Set
    End Property

    Private _EntityKeyID As Integer
    Public Property EntityKeyID() As Integer
        Get
            Return _EntityKeyID
        End Get
        Set
            _EntityKeyID = Value
        End Set
    End Property

    Private _UnitID As Integer
    Public Property UnitID() As Integer
        Get
            Return _UnitID
        End Get
        Set
            _UnitID = Value
        End Set
    End Property

    ''' <summary>
    ''' Frequency is a bare Integer; no range or meaning is enforced in this class.
    ''' </summary>
    Private _Frequency As Integer
    Public Property Frequency() As Integer
        Get
            Return _Frequency
        End Get
        Set
            _Frequency = Value
        End Set
    End Property

    Private _ChargeTypeID As Integer
    Public Property ChargeTypeID() As Integer
        Get
            Return _ChargeTypeID
        End Get
        Set
            _ChargeTypeID = Value
        End Set
    End Property

    Private _Amount As Decimal
    Public Property Amount() As Decimal
        Get
            Return _Amount
        End Get
        Set
            _Amount = Value
        End Set
    End Property

    Private _Comment As String
    Public Property Comment() As String
        Get
            Return _Comment
        End Get
        Set
            _Comment = Value
        End Set
    End Property

    ''' <summary>
    ''' FromDate and ToDate are value-type Dates, so an unset one reads as Date.MinValue rather than
    ''' Nothing. No rule here keeps FromDate on or before ToDate.
    ''' </summary>
    Private _FromDate As Date
    Public Property FromDate() As Date
        Get
            Return _FromDate
        End Get
        Set
            _FromDate = Value
        End Set
    End Property

    Private _ToDate As Date
    Public Property ToDate() As Date
        Get
            Return _ToDate
        End Get
        Set
            _ToDate = Value
        End Set
    End Property

    Private _MetaTag As String
    Public Property MetaTag() As String
        Get
            Return _MetaTag
        End Get
        Set
            _MetaTag = Value
        End Set
    End Property

    ''' <summary>
    ''' The list starts empty, so a new charge can take Add calls right away. The setter still
    ''' accepts Nothing, and code that reads the list after such an assignment must handle that.
    ''' </summary>
    Private _CreditAllocations As List(Of RecurringCharge.CreditAllocation) = New List(Of RecurringCharge.CreditAllocation)
    Public Property CreditAllocations() As List(Of RecurringCharge.CreditAllocation)
        Get
            Return _CreditAllocations
        End Get
        Set
            _CreditAllocations = Value
        End Set
    End Property

    ''' <summary>
    ''' Carries a subset of RecurringCharge: it has no charge ID, entity pair, MetaTag or
    ''' allocations. Those must be supplied separately when a full RecurringCharge is built from it.
    ''' </summary>
    Public Class MoveInModel

        Private _ChargeTypeID As Integer
        Public Property ChargeTypeID() As Integer
            Get
                Return _ChargeTypeID
            End Get
            Set
                _ChargeTypeID = Value
            End Set
        End Property

        Private _UnitID As Integer
        Public Property UnitID() As Integer
            Get
                Return _UnitID
            End Get
            Set
                _UnitID = Value
            End Set
        End Property

        Private _Amount As Decimal
        Public Property Amount() As Decimal
            Get
                Return _Amount
            End Get
            Set
                _Amount = Value
            End Set
        End Property

        Private _Comment As String
        Public Property Comment() As String
            Get
                Return _Comment
            End Get
            Set
                _Comment = Value
            End Set
        End Property

        Private _Frequency As Integer
        Public Property Frequency() As Integer
            Get
                Return _Frequency
            End Get
            Set
                _Frequency = Value
            End Set
        End Property

        Private _FromDate As Date
        Public Property FromDate() As Date
            Get
                Return _FromDate
            End Get
            Set
                _FromDate = Value
            End Set
        End Property

        Private _ToDate As Date
        Public Property ToDate() As Date
            Get
                Return _ToDate
            End Get
            Set
                _ToDate = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' One allocation splits part of a charge to its own charge type and amount. Nothing checks
    ''' that the allocations on a charge add up to, or stay within, the parent's Amount.
    ''' </summary>
    Public Class CreditAllocation

        Private _RecurringCreditAllocationID As Integer
        Public Property RecurringCreditAllocationID() As Integer
            Get
                Return _RecurringCreditAllocationID
            End Get
            Set
                _RecurringCreditAllocationID = Value
            End Set
        End Property

        ''' <summary>
        ''' This field is not filled in when an allocation is added to a charge's CreditAllocations
        ''' list, so the caller must set it to match the parent's RecurringChargeID.
        ''' </summary>
        Private _RecurringChargeID As Integer
        Public Property RecurringChargeID() As Integer
            Get
                Return _RecurringChargeID
            End Get
            Set
                _RecurringChargeID = Value
            End Set
        End Property

        Private _ChargeTypeID As Integer
        Public Property ChargeTypeID() As Integer
            Get
                Return _ChargeTypeID
            End Get
            Set
                _ChargeTypeID = Value
            End Set
        End Property

        Private _Amount As Decimal
        Public Property Amount() As Decimal
            Get
                Return _Amount
            End Get
            Set
                _Amount = Value
            End Set
        End Property

    End Class

End Class
