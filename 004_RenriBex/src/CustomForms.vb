''' <summary>
''' Holds one custom form record and fetches such records from a REST service through
''' RentManagerAPIHelper. GetCustomForms turns the three optional ID lists in GetCustomFormsParms
''' into semicolon-separated "field,in,(values)" clauses. It names the fields to return and posts
''' both to /CustomForms/GetByPost. The helper's reply is returned as PFDataResponse(Of
''' CustomForms). The two enums give numeric codes for form templates and form types.
''' </summary>
Public Class CustomForms

    Private _CustomFormID As Integer
    Public Property CustomFormID() As Integer
        Get
            Return _CustomFormID
        End Get
        Set(ByVal value As Integer)
            _CustomFormID = value
        End Set
    End Property

    Private _Name As String
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Private _CustomFormTypeID As String
    Public Property CustomFormTypeID() As String
        Get
            Return _CustomFormTypeID
        End Get
        Set(ByVal value As String)
            _CustomFormTypeID = value
        End Set
    End Property

    Private _Description As String
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property

    Private _SystemReportID As String
    Public Property SystemReportID() As String
        Get
            Return _SystemReportID
        End Get
        Set(ByVal value As String)
            _SystemReportID = value
        End Set
    End Property

    Private _IsSystemReport As Boolean
    Public Property IsSystemReport() As Boolean
        Get
            Return _IsSystemReport
        End Get
        Set(ByVal value As Boolean)
            _IsSystemReport = value
        End Set
    End Property

    Private _TemplateID As String
    Public Property TemplateID() As String
        Get
            Return _TemplateID
        End Get
        Set(ByVal value As String)
            _TemplateID = value
        End Set
    End Property

    ''' <summary>
    ''' Each list is optional; GetCustomForms adds a filter clause for each list that is set.
    ''' </summary>
    Public Class GetCustomFormsParms

        Private _CustomFormIDs As List(Of Integer)
        Public Property CustomFormIDs() As List(Of Integer)
            Get
                Return _CustomFormIDs
            End Get
            Set(ByVal value As List(Of Integer))
                _CustomFormIDs = value
            End Set
        End Property

        Private _CustomFormTypeIDs As List(Of String)
        Public Property CustomFormTypeIDs() As List(Of String)
            Get
                Return _CustomFormTypeIDs
            End Get
            Set(ByVal value As List(Of String))
                _CustomFormTypeIDs = value
            End Set
        End Property

        Private _TemplateIDs As List(Of String)
        Public Property TemplateIDs() As List(Of String)
            Get
                Return _TemplateIDs
            End Get
            Set(ByVal value As List(Of String))
                _TemplateIDs = value
            End Set
        End Property
    End Class

    Public Enum eCustomFormTemplates
        None
        Statement8_5x11
        Estimate
        Invoice
        ''' <summary>
        ''' PurchaseOrder is pinned to 5, so 4 is skipped after Invoice (3) and the members that
        ''' follow count on from there: ServiceIssue is 6, OwnerStatement 7, and so on up to
        ''' StatementOption2Lockbox at 15.
        ''' </summary>
        PurchaseOrder = 5
        ServiceIssue
        OwnerStatement
        Statement8_5x11WithRunningBalance
        Statement8_5x11WithMU
        Statement8_5x11WithUnitColumn
        Statement8_5x11WithAccountColumn
        InvoiceWithMUInfo
        OwnerEstimate
        StatementOption2
        StatementOption2Lockbox
    End Enum

    ''' <summary>
    ''' No values are pinned, so these run from 0 (NotSet) to 8 (OwnerEstimate) without gaps.
    ''' </summary>
    Public Enum eCustomFormType
        NotSet
        Customer
        Estimate
        Invoice
        PurchaseOrder
        ServiceIssue
        OwnerStatement
        OwnerInvoice
        OwnerEstimate
    End Enum

    ''' <summary>
    ''' Params must not be Nothing, because its list properties are read directly.
    ''' </summary>
    Public Function GetCustomForms(ByVal RestURL As String, ByVal APIToken As String, ByVal Params As GetCustomFormsParms) As PFDataResponse(Of CustomForms)
        Dim filter As String = String.Empty
        ' The ID filter is added only for a non-empty list. The type and template filters below
        ' need only a non-null list, so an empty list still adds a clause with empty parentheses.
        If Params.CustomFormIDs IsNot Nothing AndAlso Params.CustomFormIDs.Count > 0 Then
            filter = "CustomFormID,in,(" & String.Join(",", Params.CustomFormIDs.Select(Function(x) x.ToString).ToArray) & ");"
        End If
        Dim TypeFilter As String = String.Empty
        If Params.CustomFormTypeIDs IsNot Nothing Then
            ' String IDs are joined as given, without quotes around each value.
            TypeFilter = "CustomFormTypeID,in,(" & String.Join(",", Params.CustomFormTypeIDs.Select(Function(x) x).ToArray) & ");"
        End If
        Dim TemplateFilter As String = String.Empty
        If Params.TemplateIDs IsNot Nothing Then
            TemplateFilter = "TemplateID,in,(" & String.Join(",", Params.TemplateIDs.Select(Function(x) x).ToArray) & ");"
        End If
        Dim Filters As String = filter & TypeFilter & TemplateFilter
        ' Example: IDs {3,7} and TemplateIDs {"A"} give
        ' "CustomFormID,in,(3,7);TemplateID,in,(A);". TrimEnd then drops the final semicolon, so
        ' no empty clause follows the last one.
        Filters = Filters.TrimEnd(";")

        Dim Fields As String = "CustomFormID,Name,CustomFormTypeID,Description,IsSystemReport,SystemReportID,TemplateID,"
        ' Trimming the trailing comma leaves a plain comma-separated field list.
        Fields = Fields.TrimEnd(",")
        Dim embeds = String.Empty
        Dim Urn As String = "/CustomForms/GetByPost"

        Dim PostParms As New RentManagerAPIHelper.GetOptionsModel
        PostParms.Embeds = embeds
        PostParms.Filters = Filters
        PostParms.Fields = Fields
        PostParms.PageNumber = -1
        PostParms.PageSize = -1

        Dim RMAPI As New RentManagerAPIHelper
        ' The generic call names the result type, so the helper's reply comes back typed as
        ' CustomForms.
        Return RMAPI.PostRentManagerData(Of CustomForms)(RestURL, APIToken, Urn, PostParms)

    End Function

End Class
