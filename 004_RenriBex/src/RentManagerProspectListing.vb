' Builds a table of prospect recipients for chosen properties from a property-management REST API,
' with each recipient joined to its property and owner. GetRecipientsForPropertiesAndStatuses
' drives the flow: a subclass fetches recipients, GetProperties fetches the properties, and the
' two JSON arrays are joined on PropertyID. Each joined pair goes to the subclass's
' PushRecipientsToDataTable, which can call PopulateCommonRecipientColumns and
' GetAddressByAddressType. The matched property is passed through the shared _joProperty field,
' not as an argument, so it must be set before each push. GenerateTable gives the fixed columns,
' and subclasses add theirs through AddCustomColumns.
Imports RenriBex.RentManagerAPIHelper

Public MustInherit Class RentManagerProspectListing

    Private _RestURL As String
    Private _APIToken As String
    Private _PropertyIDs As List(Of Properties)
    Private _ProspectStatusList As List(Of ProspectStatuses)
    Private _AddressTypeID As Integer
    Private _UseContactAddress As Boolean
    Private _ContactEnvelopOption As ContactEnvelopOption
    ''' <summary>
    ''' Stays Nothing until the first joined pair. The loop in GetRecipientsForPropertiesAndStatuses
    ''' then overwrites it before each push, and after the loop it holds the last matched property.
    ''' </summary>
    Private _joProperty As Newtonsoft.Json.Linq.JObject = Nothing

    ''' <summary>
    ''' Stores the settings as given; the two lists are kept by reference, not copied.
    ''' </summary>
    Public Sub New(
        ByVal RestURL As String,
        ByVal APIToken As String,
        ByVal PropertyIDs As List(Of Properties),
        ByVal ProspectStatusList As List(Of ProspectStatuses),
        ByVal AddressTypeID As Integer,
        ByVal UseContactAddress As Boolean,
        ByVal ContactEnvelopOption As ContactEnvelopOption
        )
        _RestURL = RestURL
        _APIToken = APIToken
        _PropertyIDs = PropertyIDs
        _ProspectStatusList = ProspectStatusList
        _AddressTypeID = AddressTypeID
        _UseContactAddress = UseContactAddress
        _ContactEnvelopOption = ContactEnvelopOption
    End Sub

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

    Protected ReadOnly Property PropertyIDs As List(Of Properties)
        Get
            Return _PropertyIDs
        End Get
    End Property

    Protected ReadOnly Property ProspectStatusList As List(Of ProspectStatuses)
        Get
            Return _ProspectStatusList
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

    Protected ReadOnly Property ContactEnvelopOption As ContactEnvelopOption
        Get
            Return _ContactEnvelopOption
        End Get
    End Property

    Protected ReadOnly Property JoProperty As Newtonsoft.Json.Linq.JObject
        Get
            Return _joProperty
        End Get
    End Property

    ''' <summary>
    ''' PopulateCommonRecipientColumns writes to these column names, so renaming a column means
    ''' changing both places.
    ''' </summary>
    Protected Function GenerateTable() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("Property", Type.GetType("System.String"))
        dt.Columns.Add("Owner", Type.GetType("System.String"))
        dt.Columns.Add("ProspectID", Type.GetType("System.Int32"))
        dt.Columns.Add("LastName", Type.GetType("System.String"))
        dt.Columns.Add("FirstName", Type.GetType("System.String"))
        dt.Columns.Add("Prospect", Type.GetType("System.String"))
        dt.Columns.Add("Street", Type.GetType("System.String"))
        dt.Columns.Add("City", Type.GetType("System.String"))
        dt.Columns.Add("State", Type.GetType("System.String"))
        dt.Columns.Add("ZIP", Type.GetType("System.String"))
        dt.Columns.Add("OwnerID", Type.GetType("System.Int32"))
        dt.Columns.Add("PropertyID", Type.GetType("System.Int32"))
        dt.Columns.Add("Color", Type.GetType("System.String"))
        ' Runs after the fixed columns are added, so subclass columns always come after them.
        AddCustomColumns(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Returns the empty table with its columns when either fetch fails or returns no JSON.
    ''' Otherwise it returns one row per joined pair, sorted.
    ''' </summary>
    Public Function GetRecipientsForPropertiesAndStatuses() As DataTable

        Dim restAPI As New RentManagerAPIHelper(),
            joRecipients As Newtonsoft.Json.Linq.JArray,
            joProperties As Newtonsoft.Json.Linq.JArray,
            pfdr As PFDataResponse = New PFDataResponse(),
            joProperty As Newtonsoft.Json.Linq.JObject,
            joRecipient As Newtonsoft.Json.Linq.JObject,
            strServiceName As String = String.Empty,
            strEmbeds As String = String.Empty,
            strFields As String = String.Empty,
            dt As DataTable = GenerateTable(),
            pfdrGetRecipients As PFDataResponse,
            pfdrGetProperties As PFDataResponse

        '*********************
        '*** GET RECIPIENTS ***
        '*********************
        pfdrGetRecipients = GetRecipientsForProperties()

        ' Both requests are made before either result is checked, so properties are still
        ' requested when the recipient call has failed.
        pfdrGetProperties = GetProperties()

        ' Only a zero ReturnCode with non-empty JSON is parsed.
        If pfdrGetRecipients.ReturnCode = 0 And Not String.IsNullOrEmpty(pfdrGetRecipients.ReturnDataAsJSON) Then
            joRecipients = Newtonsoft.Json.Linq.JArray.Parse(pfdrGetRecipients.ReturnDataAsJSON)
        Else
            Return dt
        End If

        '*********************
        '*** GET PROPERTIES ***
        '*********************
        If pfdrGetProperties.ReturnCode = 0 And Not String.IsNullOrEmpty(pfdrGetProperties.ReturnDataAsJSON) Then
            joProperties = Newtonsoft.Json.Linq.JArray.Parse(pfdrGetProperties.ReturnDataAsJSON)
        Else
            Return dt
        End If

        '*** Link Properties and People ***
        Dim linked = From ps In joRecipients
                     Join pr In joProperties On ps("PropertyID") Equals pr("PropertyID")
                     Select ps, pr

        '*****************************************
        '*** POPULATE DATATABLE FOR OUTPUT MODEL ***
        '*****************************************
        For Each link In linked
            ' The join is an inner join: a recipient whose PropertyID matches no returned property
            ' gets no row.
            joRecipient = link.ps
            ' This must be set before the push, because PopulateCommonRecipientColumns reads the
            ' property through JoProperty rather than taking it as a parameter.
            _joProperty = link.pr

            PushRecipientsToDataTable(dt, joRecipient)

        Next


        '*** ORDER BY PROPERTY ***
        Dim dv As New DataView(dt)
        ' Sorts by property short name and then by the Prospect column; ToTable builds a new table
        ' in that order.
        dv.Sort = "Property, Prospect"

        Return dv.ToTable()

    End Function

    'Get Properties
    Private Function GetProperties() As PFDataResponse(Of PropertyInfo)
        Dim RMAH As New RentManagerAPIHelper
        Dim ServiceName As String
        Dim pfdr As New PFDataResponse(Of PropertyInfo)
        ' An empty ID list gives an empty string, so no filter is set and the search is not
        ' limited by property.
        Dim strPropertyIDList As String = Properties.ConvertPropertyListToString(PropertyIDs)
        Dim gom As New RentManagerAPIHelper.GetOptionsModel
        ' Embedding PrimaryOwner is what makes PrimaryOwner.Name available. These fields match
        ' PropertyInfo and the keys that PopulateCommonRecipientColumns reads.
        gom.Embeds = "PrimaryOwner"
        gom.Fields = "PrimaryOwner.Name,PrimaryOwnerID,PropertyID,ShortName"
        ' ConvertPropertyListToString leaves no trailing separator, so the list is sent as the
        ' filter as it is.
        gom.FilterExpression = If(strPropertyIDList.Length > 0, "PropertyID,in,(" & strPropertyIDList & ")", String.Empty)
        ServiceName = "/Properties/Search"

        ' Posts the options to /Properties/Search and deserializes the result into PropertyInfo
        ' records.
        pfdr = RMAH.PostRentManagerData(Of PropertyInfo)(RestURL, APIToken, ServiceName, gom)

        If Not pfdr.ValueList Is Nothing Then
            ' The typed list is serialized back to JSON so the caller can parse it as a JArray, in
            ' the same way as the recipients. PropertyInfo's property names become the JSON keys.
            pfdr.ReturnDataAsJSON = Newtonsoft.Json.JsonConvert.SerializeObject(pfdr.ValueList)
        Else
            ' An empty string makes the caller stop and return the empty table.
            pfdr.ReturnDataAsJSON = String.Empty
        End If

        Return pfdr

    End Function
    Protected MustOverride Sub AddCustomColumns(ByRef table As DataTable)


    ''' <summary>
    ''' The caller parses ReturnDataAsJSON as an array of objects, each of which needs a PropertyID
    ''' for the join. A non-zero ReturnCode or empty JSON yields an empty table.
    ''' </summary>
    Protected MustOverride Function GetRecipientsForProperties() As PFDataResponse

    ''' <summary>
    ''' Called once per joined pair, after JoProperty has been set to that recipient's property.
    ''' </summary>
    Protected MustOverride Sub PushRecipientsToDataTable(ByRef dt As DataTable, ByVal joRecipient As Newtonsoft.Json.Linq.JObject)

    ''' <summary>
    ''' Fills every fixed column except LastName, FirstName and Prospect, which the subclass has to
    ''' set. A missing address (Nothing) leaves Street, City, State and ZIP as empty strings.
    ''' </summary>
    Protected Sub PopulateCommonRecipientColumns(ByRef row As DataRow, ByVal joRecipient As Newtonsoft.Json.Linq.JObject, ByVal jtAddress As Newtonsoft.Json.Linq.JToken)

        Dim jtColor As Newtonsoft.Json.Linq.JToken = Nothing

        row("ProspectID") = joRecipient("ProspectID")
        row("PropertyID") = joRecipient("PropertyID")

        row("Property") = JoProperty("ShortName")
        If Not IsNothing(JoProperty) Then
            row("OwnerID") = JoProperty("PrimaryOwnerID")
            row("Owner") = JoProperty("PrimaryOwner")("Name")
        Else
            row("OwnerID") = String.Empty
            row("Owner") = String.Empty
        End If

        ' "Default" is used when the recipient has no Color or its Name is empty.
        ' A prospect without a color comes back with Color as a JSON null.
        If TypeOf joRecipient("Color") Is Newtonsoft.Json.Linq.JObject Then
            jtColor = joRecipient("Color")
            ' For example, Color {"Name":"Blue"} writes "Blue", while {"Name":""} writes
            ' "Default".
            If Not IsNothing(jtColor("Name")) AndAlso Not String.IsNullOrEmpty(CStr(jtColor("Name"))) Then
                row("Color") = jtColor("Name")
            Else
                row("Color") = "Default"
            End If
        Else
            row("Color") = "Default"
        End If

        If Not IsNothing(jtAddress) Then
            row("Street") = jtAddress("Street")
            row("City") = jtAddress("City")
            row("State") = jtAddress("State")
            row("ZIP") = jtAddress("PostalCode")
        Else
            row("Street") = String.Empty
            row("City") = String.Empty
            row("State") = String.Empty
            row("ZIP") = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' When joContact is Nothing, the recipient is used in its place. UseContactAddress picks whose
    ''' Addresses are searched. A non-zero AddressTypeID takes the first address of that type,
    ''' compared as text, so type 3 matches "3". Zero takes the first address flagged IsPrimary.
    ''' When nothing matches, the result is Nothing.
    ''' </summary>
    Protected Function GetAddressByAddressType(ByVal joContact As Newtonsoft.Json.Linq.JObject, ByVal joRecipient As Newtonsoft.Json.Linq.JObject) As Newtonsoft.Json.Linq.JToken
        If joContact Is Nothing Then joContact = joRecipient
        If Me.AddressTypeID <> 0 Then
            If Me.UseContactAddress = True Then
                Return joContact("Addresses").FirstOrDefault(Function(x) CStr(x("AddressTypeID")) = Me.AddressTypeID.ToString())
            Else
                Return joRecipient("Addresses").FirstOrDefault(Function(x) CStr(x("AddressTypeID")) = Me.AddressTypeID.ToString())
            End If
        Else
            If Me.UseContactAddress = True Then
                Return joContact("Addresses").FirstOrDefault(Function(x) CBool(x("IsPrimary")))
            Else
                Return joRecipient("Addresses").FirstOrDefault(Function(x) CBool(x("IsPrimary")))
            End If
        End If
    End Function

    ''' <summary>
    ''' Shapes of records returned by the API.
    ''' </summary>
    Protected Class Address
        Public Property AddressTypeID As Integer
        Public Property Street As String
        Public Property City As String
        Public Property State As String
        Public Property PostalCode As String
        Public Property IsPrimary As Boolean
    End Class

    Protected Class ProspectInfo
        Public Property ProspectID As Integer
        Public Property PropertyID As Integer
        Public Property Name As String
        Public Property FirstName As String
        Public Property LastName As String
        Public Property Addresses As List(Of Address)
        Public Property Color As Newtonsoft.Json.Linq.JObject
    End Class

    Protected Class PrimaryOwner
        Public Property Name As String
    End Class

    ''' <summary>
    ''' This is the type GetProperties deserializes into. Its member names are the JSON keys that
    ''' PopulateCommonRecipientColumns later reads through JoProperty.
    ''' </summary>
    Protected Class PropertyInfo
        Public Property PrimaryOwner As PrimaryOwner
        Public Property PropertyID As Integer
        Public Property PrimaryOwnerID As Integer
        Public Property ShortName As String
    End Class

End Class
