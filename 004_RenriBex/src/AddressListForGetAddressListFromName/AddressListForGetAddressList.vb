' Plain data classes that hold the result of listing address lists. An outer addressLists object
' carries a status, a count and a List of list entries. Each entry holds a name, id, last-update
' time, mapping id and a statistics object of per-category address counts. There is no logic:
' every property just reads and writes its own backing field, so nothing checks that count matches
' the number of entries or that the category counts add up to total.
Imports System.Collections.Generic

Namespace AddressListForGetAddressListFromName
''' <summary>
''' Top-level container. Reference-type members are not created here, so they stay Nothing until
''' something assigns them.
''' </summary>
Public Class addressLists
    'For getting address lists:
    Private _status As Integer
    Private _count As Integer
    ''' <summary>
    ''' Never initialized in this class, so lists returns Nothing until a caller assigns it, not an
    ''' empty List; check for Nothing before iterating.
    ''' </summary>
    Private _lists As List(Of list)

    Public Property status() As Integer
        Get
            Return _status
        End Get
        Set(ByVal Value As Integer)
            _status = Value
        End Set
    End Property
    Public Property count() As Integer
        Get
            Return _count
        End Get
        Set(ByVal Value As Integer)
            _count = Value
        End Set
    End Property

    ''' <summary>
    ''' Hands out the stored List itself, so callers that add or remove items through it change this
    ''' object's contents.
    ''' </summary>
    Public Property lists() As List(Of list)
        Get
            Return _lists
        End Get
        Set(ByVal value As List(Of list))
            _lists = value
        End Set
    End Property
End Class

''' <summary>
''' One address list within the outer result. The commented layout below describes the nesting:
''' status and count belong to the outer object, and these fields plus statistics belong to each
''' entry.
''' </summary>
Public Class list

    'status	int
    'count	int
    '    list(name, id, lastUpdated, mappingId, statistics[total, standard, nonstandard, international, guaranteedDelivery, notGuaranteedDelivery, noService, nonmailable])
    Private _name As String
    Private _id As Integer
    ''' <summary>
    ''' A DateTime is a value type, so an entry that is never filled reads DateTime.MinValue here
    ''' rather than Nothing.
    ''' </summary>
    Private _lastUpdated As DateTime
    Private _mappingId As Integer
    ''' <summary>
    ''' Not created by this class, so statistics is Nothing until assigned and its counts cannot be
    ''' read before then.
    ''' </summary>
    Private _statistics As statistics
    Public Property name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    Public Property lastUpdated() As DateTime
        Get
            Return _lastUpdated
        End Get
        Set(ByVal value As DateTime)
            _lastUpdated = value
        End Set
    End Property
    Public Property mappingId() As Integer
        Get
            Return _mappingId
        End Get
        Set(ByVal value As Integer)
            _mappingId = value
        End Set
    End Property
    Public Property statistics() As statistics
        Get
            Return _statistics
        End Get
        Set(ByVal value As statistics)
            _statistics = value
        End Set
    End Property

End Class
''' <summary>
''' Integer counters for one list's addresses, broken down by mailing category. Each defaults to 0,
''' and no relation between total and the other fields is enforced here.
''' </summary>
Public Class statistics
    Private _total As Integer
    Private _standard As Integer
    Private _nonstandard As Integer
    Private _international As Integer
    Private _guaranteedDelivery As Integer
    Private _notGuaranteedDelivery As Integer
    Private _noService As Integer
    Private _nonmailable As Integer
    Public Property total() As Integer
        Get
            Return _total
        End Get
        Set(ByVal value As Integer)
            _total = value
        End Set
    End Property
    Public Property standard() As Integer
        Get
            Return _standard
        End Get
        Set(ByVal value As Integer)
            _standard = value
        End Set
    End Property
    Public Property nonstandard() As Integer
        Get
            Return _nonstandard
        End Get
        Set(ByVal value As Integer)
            _nonstandard = value
        End Set
    End Property
    Public Property international() As Integer
        Get
            Return _international
        End Get
        Set(ByVal value As Integer)
            _international = value
        End Set
    End Property
    Public Property guaranteedDelivery() As Integer
        Get
            Return _guaranteedDelivery
        End Get
        Set(ByVal value As Integer)
            _guaranteedDelivery = value
        End Set
    End Property
    Public Property notGuaranteedDelivery() As Integer
        Get
            Return _notGuaranteedDelivery
        End Get
        Set(ByVal value As Integer)
            _notGuaranteedDelivery = value
        End Set
    End Property
    Public Property noService() As Integer
        Get
            Return _noService
        End Get
        Set(ByVal value As Integer)
            _noService = value
        End Set
    End Property
    Public Property nonmailable() As Integer
        Get
            Return _nonmailable
        End Get
        Set(ByVal value As Integer)
            _nonmailable = value
        End Set
    End Property
End Class

End Namespace
