''' <summary>
''' Turns a JSON array of vendor records, fetched by a subclass, into a DataTable sorted by vendor.
''' GetRecipients builds the table through GenerateTable and the subclass's AddCustomColumns. It
''' then takes the response from GetRecipientsForListing and hands each JSON object to
''' PushRecipientsToDataTable. GetAddressByAddressType and PopulateCommonRecipientColumns are
''' helpers for the subclass, driven by the AddressTypeID and UseContactAddress constructor
''' settings.
''' </summary>
Public MustInherit Class RentManagerVendorListing
    Private _RestURL As String
    Private _APIToken As String
    Private _AddressTypeID As Integer
    Private _UseContactAddress As Boolean

    Protected ReadOnly Property RestURL As String
        Get
            Return _RestURL
        End Get
    End Property

    Protected ReadOnly Property APIToken As String
        Get
            Return _APIToken
        End Get
    End Property

    Protected ReadOnly Property AddressTypeID As Integer
        Get
            Return _AddressTypeID
        End Get
    End Property

    Protected ReadOnly Property UseContactAddress As Boolean
        Get
            Return _UseContactAddress
        End Get
    End Property

    Private _ContactEnvelopOption As ContactEnvelopOption
    Protected ReadOnly Property ContactEnvelopOption As ContactEnvelopOption
        Get
            Return _ContactEnvelopOption
        End Get
    End Property

    ''' <summary>
    ''' Stores the arguments as given; unlike the owner listing, there are no owner or status
    ''' filters here.
    ''' </summary>
    Public Sub New(RestURL As String, APIToken As String, AddressTypeID As Integer, UseContactAddress As Boolean, ContactEnvelopOption As ContactEnvelopOption)
        _RestURL = RestURL
        _APIToken = APIToken
        _AddressTypeID = AddressTypeID
        _UseContactAddress = UseContactAddress
        _ContactEnvelopOption = ContactEnvelopOption
    End Sub

    ''' <summary>
    ''' Generate the initial table shell
    ''' </summary>
    Protected Function GenerateTable() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("VendorID", Type.GetType("System.Int32"))
        dt.Columns.Add("Vendor", Type.GetType("System.String"))
        dt.Columns.Add("Name", Type.GetType("System.String"))
        dt.Columns.Add("FirstName", Type.GetType("System.String"))
        dt.Columns.Add("LastName", Type.GetType("System.String"))
        dt.Columns.Add("Street", Type.GetType("System.String"))
        dt.Columns.Add("City", Type.GetType("System.String"))
        dt.Columns.Add("State", Type.GetType("System.String"))
        dt.Columns.Add("ZIP", Type.GetType("System.String"))
        dt.Columns.Add("PaymentMethod", Type.GetType("System.String"))
        dt.Columns.Add("IsActive", Type.GetType("System.String"))
        dt.Columns.Add("Is1099", Type.GetType("System.String"))
        dt.Columns.Add("Vendor1099Category", Type.GetType("System.String"))

        ' Subclass columns are appended after the fixed ones; a name repeated from above makes the
        ' DataTable throw.
        AddCustomColumns(dt)

        Return dt
    End Function
    Protected MustOverride Sub AddCustomColumns(ByRef table As DataTable)
    Protected MustOverride Function GetRecipientsForListing() As PFDataResponse
    Protected MustOverride Sub PushRecipientsToDataTable(ByRef dt As DataTable, joRecipient As Newtonsoft.Json.Linq.JObject)
    ''' <summary>
    ''' Defaults to Nothing and is exposed to subclasses; PopulateCommonRecipientColumns in this
    ''' class does not consult it.
    ''' </summary>
    Protected _joProperty As Newtonsoft.Json.Linq.JObject = Nothing
    Protected ReadOnly Property JoProperty As Newtonsoft.Json.Linq.JObject
        Get
            Return _joProperty
        End Get
    End Property

    Public Function GetRecipients() As DataTable
        Dim dt As DataTable = GenerateTable()
        Dim response As PFDataResponse = GetRecipientsForListing()
        Dim ja As Newtonsoft.Json.Linq.JArray

        ' A failed call or an empty payload returns the empty, fully shaped table instead of rows.
        If response.ReturnCode = 0 And Not String.IsNullOrEmpty(response.ReturnDataAsJSON) Then
            ja = Newtonsoft.Json.Linq.JArray.Parse(response.ReturnDataAsJSON)
        Else
            Return dt
        End If

        ' Elements must be JSON objects for this cast to succeed.
        For Each item As Newtonsoft.Json.Linq.JObject In ja
            PushRecipientsToDataTable(dt, item)
        Next

        ' Returns a new table ordered by the Vendor column. This class never fills Vendor itself,
        ' so the order depends on subclasses setting it.
        Return New DataView(dt) With {.Sort = "Vendor"}.ToTable
    End Function

    ''' <summary>
    ''' Fills only VendorID and the four address columns. Name, Vendor and the rest are left to the
    ''' subclass, as is adding the row to the table.
    ''' </summary>
    Protected Sub PopulateCommonRecipientColumns(ByRef row As DataRow, ByVal joRecipient As Newtonsoft.Json.Linq.JObject, jtAddress As Newtonsoft.Json.Linq.JToken)

        row("VendorID") = joRecipient.Item("VendorID")

        If Not IsNothing(jtAddress) Then
            row("Street") = jtAddress.Item("Street")
            row("City") = jtAddress.Item("City")
            row("State") = jtAddress.Item("State")
            row("ZIP") = jtAddress.Item("PostalCode")
        Else
            ' A missing address leaves empty strings, not DBNull, in the address columns.
            row("Street") = String.Empty
            row("City") = String.Empty
            row("State") = String.Empty
            row("ZIP") = String.Empty
        End If
    End Sub

    Protected Function GetAddressByAddressType(joContact As Newtonsoft.Json.Linq.JObject, joRecipient As Newtonsoft.Json.Linq.JObject) As Newtonsoft.Json.Linq.JToken
        ' Falls back to the recipient when no contact is given.
        If joContact Is Nothing Then joContact = joRecipient
        Dim jtAddress As Newtonsoft.Json.Linq.JToken

        ' A nonzero AddressTypeID matches by type, and zero matches by the primary flag. For
        ' example, 5 picks the first address with AddressTypeID "5", while 0 picks the first with
        ' IsPrimary true. The address comes from the contact or the recipient according to
        ' UseContactAddress, and Nothing is returned when none matches.
        If Me.AddressTypeID Then
            If UseContactAddress Then
                jtAddress = joContact("Addresses").FirstOrDefault(Function(x) x.Item("AddressTypeID") = AddressTypeID.ToString())
            Else
                jtAddress = joRecipient("Addresses").FirstOrDefault(Function(x) x.Item("AddressTypeID") = AddressTypeID.ToString())
            End If
        Else
            If UseContactAddress Then
                jtAddress = joContact("Addresses").FirstOrDefault(Function(x) CBool(x.Item("IsPrimary")))
            Else
                jtAddress = joRecipient("Addresses").FirstOrDefault(Function(x) CBool(x.Item("IsPrimary")))
            End If
        End If
        Return jtAddress
    End Function

#Region "Response Object Classes"
    Protected Class VendorInfo
        Public Property VendorID As Integer
        Public Property PaymentMethod As String
        Public Property IsActive As Boolean
        Public Property Is1099 As Boolean
        ''' <summary>
        ''' With no As clause, this property is typed Object.
        ''' </summary>
        Public Property Vendor1099Category
        Public Property Name As String
        Public Property FirstName As String
        Public Property LastName As String
        Public Property Addresses As List(Of Address)
    End Class
    Protected Class Address
        Public Property AddressTypeID As Integer
        Public Property Street As String
        Public Property City As String
        Public Property State As String
        Public Property PostalCode As String
        Public Property IsPrimary As Boolean
    End Class
#End Region ' Response Object Classes
End Class
