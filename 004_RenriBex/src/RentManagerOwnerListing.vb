''' <summary>
''' Turns a JSON array of owner records, fetched by a subclass, into a DataTable sorted by owner.
''' GetRecipientsForOwnersAndStatuses drives the flow. GenerateTable builds the fixed columns and
''' lets the subclass add its own, GetRecipientsForListing supplies the response, and
''' PushRecipientsToDataTable is called once per JSON object. Subclasses use GetAddressByAddressType
''' to pick an address and PopulateCommonRecipientColumns to fill the shared columns. The
''' constructor settings and the optional _joProperty object are the state that steers those
''' helpers.
''' </summary>
Public MustInherit Class RentManagerOwnerListing
    Private _RestURL As String
    Private _APIToken As String
    Private _OwnerIDs As List(Of Owners)
    Private _OwnerStatusList As List(Of OwnerStatuses)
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

    Protected ReadOnly Property OwnerIDs As List(Of Owners)
        Get
            Return _OwnerIDs
        End Get
    End Property

    Protected ReadOnly Property OwnerStatusList As List(Of OwnerStatuses)
        Get
            Return _OwnerStatusList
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
    ''' Stores each argument as given; afterwards the settings are only read through the protected
    ''' properties, and AddressTypeID and UseContactAddress steer GetAddressByAddressType.
    ''' </summary>
    Public Sub New(RestURL As String, APIToken As String, OwnerIDs As List(Of Owners), OwnerStatusList As List(Of OwnerStatuses), AddressTypeID As Integer, UseContactAddress As Boolean, ContactEnvelopOption As ContactEnvelopOption)
        _RestURL = RestURL
        _APIToken = APIToken
        _OwnerIDs = OwnerIDs
        _OwnerStatusList = OwnerStatusList
        _AddressTypeID = AddressTypeID
        _UseContactAddress = UseContactAddress
        _ContactEnvelopOption = ContactEnvelopOption
    End Sub

    ''' <summary>
    ''' Generate the initial table shell
    ''' </summary>
    Protected Function GenerateTable() As DataTable
        Dim dt As New DataTable
        ' These column names are the keys that PopulateCommonRecipientColumns writes to and that
        ' the final sort uses, so renaming one breaks those lookups.
        dt.Columns.Add("OwnerID", Type.GetType("System.Int32"))
        dt.Columns.Add("Owner", Type.GetType("System.String"))
        dt.Columns.Add("Name", Type.GetType("System.String"))
        dt.Columns.Add("DisplayName", Type.GetType("System.String"))
        dt.Columns.Add("Status", Type.GetType("System.String"))
        dt.Columns.Add("Balance", Type.GetType("System.Decimal"))
        dt.Columns.Add("FirstName", Type.GetType("System.String"))
        dt.Columns.Add("LastName", Type.GetType("System.String"))
        dt.Columns.Add("Street", Type.GetType("System.String"))
        dt.Columns.Add("City", Type.GetType("System.String"))
        dt.Columns.Add("State", Type.GetType("System.String"))
        dt.Columns.Add("ZIP", Type.GetType("System.String"))
        dt.Columns.Add("IsPrimary", Type.GetType("System.String"))
        dt.Columns.Add("PaymentMethod", Type.GetType("System.String"))

        ' Runs after the fixed columns exist, so a subclass can append its own columns; reusing a
        ' name from above makes the DataTable throw on the duplicate.
        AddCustomColumns(dt)

        Return dt
    End Function
    Protected MustOverride Sub AddCustomColumns(ByRef table As DataTable)
    Protected MustOverride Function GetRecipientsForListing() As PFDataResponse
    Protected MustOverride Sub PushRecipientsToDataTable(ByRef dt As DataTable, joRecipient As Newtonsoft.Json.Linq.JObject)
    ''' <summary>
    ''' Stays Nothing unless a subclass assigns it. Once it is set, PopulateCommonRecipientColumns
    ''' takes OwnerID and Owner from this object's PrimaryOwnerID and PrimaryOwner.Name instead of
    ''' from each recipient.
    ''' </summary>
    Protected _joProperty As Newtonsoft.Json.Linq.JObject = Nothing
    Protected ReadOnly Property JoProperty As Newtonsoft.Json.Linq.JObject
        Get
            Return _joProperty
        End Get
    End Property

    Public Function GetRecipientsForOwnersAndStatuses() As DataTable
        Dim dt As DataTable = GenerateTable()
        Dim response As PFDataResponse = GetRecipientsForListing()
        Dim ja As Newtonsoft.Json.Linq.JArray

        ' A nonzero ReturnCode or an empty or missing payload returns the empty table with its
        ' full schema instead of throwing. Both tests run because And does not short-circuit.
        If response.ReturnCode = 0 And Not String.IsNullOrEmpty(response.ReturnDataAsJSON) Then
            ja = Newtonsoft.Json.Linq.JArray.Parse(response.ReturnDataAsJSON)
        Else
            Return dt
        End If

        ' Each array element must be a JSON object, or the cast fails.
        For Each item As Newtonsoft.Json.Linq.JObject In ja
            PushRecipientsToDataTable(dt, item)
        Next

        ' The DataView and ToTable return a new table ordered by the Owner column, so the order of
        ' the response is not kept.
        Return New DataView(dt) With {.Sort = "Owner"}.ToTable
    End Function

    ''' <summary>
    ''' Only sets values on the given row; adding the row to a table is left to the caller. ZIP
    ''' comes from the address's PostalCode field.
    ''' </summary>
    Protected Sub PopulateCommonRecipientColumns(ByRef row As DataRow, ByVal joRecipient As Newtonsoft.Json.Linq.JObject, jtAddress As Newtonsoft.Json.Linq.JToken)

        If Not IsNothing(JoProperty) Then
            row("OwnerID") = JoProperty.Item("PrimaryOwnerID")
            row("Owner") = JoProperty.Item("PrimaryOwner")("Name")
        Else
            row("OwnerID") = joRecipient.Item("OwnerID")
            row("Owner") = joRecipient.Item("Name")
        End If

        ' With no address, every address column gets an empty string, not DBNull.
        If Not IsNothing(jtAddress) Then
            row("Street") = jtAddress.Item("Street")
            row("City") = jtAddress.Item("City")
            row("State") = jtAddress.Item("State")
            row("ZIP") = jtAddress.Item("PostalCode")
        Else
            row("Street") = String.Empty
            row("City") = String.Empty
            row("State") = String.Empty
            row("ZIP") = String.Empty
        End If
    End Sub

    Protected Function GetAddressByAddressType(joContact As Newtonsoft.Json.Linq.JObject, joRecipient As Newtonsoft.Json.Linq.JObject) As Newtonsoft.Json.Linq.JToken
        ' When no contact is given it falls back to the recipient, so UseContactAddress then reads
        ' the recipient's own addresses.
        If joContact Is Nothing Then joContact = joRecipient
        Dim jtAddress As Newtonsoft.Json.Linq.JToken

        ' The Integer is tested as a Boolean: any nonzero ID selects by type, and zero selects by
        ' the primary flag. For example, AddressTypeID 3 returns the first address whose
        ' AddressTypeID equals "3", while 0 returns the first address with IsPrimary true. Nothing
        ' is returned when no address matches.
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
    ''' <summary>
    ''' These typed shapes mirror the owner and address JSON fields; the methods above read the JSON
    ''' tokens directly instead.
    ''' </summary>
    Protected Class OwnerInfo
        Public Property OwnerID As Integer
        Public Property PropertyID As Integer
        Public Property Name As String
        Public Property FirstName As String
        Public Property LastName As String
        Public Property PaymentMethod As String
        Public Property Addresses As List(Of Address)
    End Class
    Protected Class PrimaryOwner
        Public Property Name As String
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
