' Turns violation records fetched from a REST service into one sorted DataTable row per violation
' and matching recipient, with optional user-defined-field (UDF) columns. GetViolations drives the
' work. GenerateTable lays out the columns. The violations, the properties and the recipients
' chosen by the subclass are fetched, and tenant, property and unit UDF definitions and values
' load in parallel. The three record sets are then inner-joined on TenantID and PropertyID. For
' each joined triple the property object is stored in shared state before the subclass's
' PushRecipientsToDataTable runs, and PopulateCommonRecipientColumns reads that state and the
' parsed UDF arrays, so it relies on GetViolations having set them first.
Imports Newtonsoft.Json.Linq

Public MustInherit Class RentManagerViolationListing
    ''' <summary>
    ''' Typed shape of one address entry; its property names match the JSON keys
    ''' GetAddressByAddressType and PopulateCommonRecipientColumns read from a recipient's Addresses
    ''' array.
    ''' </summary>
    Protected Class Address
        Public Property AddressTypeID As Integer
        Public Property Street As String
        Public Property City As String
        Public Property State As String
        Public Property PostalCode As String
        Public Property IsPrimary As Boolean
    End Class

    Protected Class Color
        Public Property ColorID As Integer
        Public Property Name As String
    End Class

    Protected Class TenantInfo
        Public Property Balance As Decimal
        Public Property TenantID As Integer
        Public Property PropertyID As Integer
        Public Property Name As String
        Public Property FirstName As String
        Public Property LastName As String
        Public Property StatementMethod As String
        Public Property Status As String
        Public Property Addresses As List(Of Address)
        Public Property Color As Color
    End Class

    Protected Class PrimaryOwner
        Public Property Name As String
    End Class

    ''' <summary>
    ''' Shape of each property returned by GetProperties. Its members match the Fields list
    ''' requested there, so the JSON it serializes to carries ShortName, PrimaryOwnerID and
    ''' PrimaryOwner.Name for PopulateCommonRecipientColumns.
    ''' </summary>
    Protected Class PropertyInfo
        Public Property PrimaryOwner As PrimaryOwner
        Public Property PropertyID As Integer
        Public Property PrimaryOwnerID As Integer
        Public Property ShortName As String
    End Class

    Private _RestURL As String
    Private _APIToken As String
    Private _PropertyIDs As List(Of Properties)
    Private _AddressTypeID As Integer
    Private _UseContactAddress As Boolean
    Private _ContactEnvelopOption As ContactEnvelopOption

    ''' <summary>
    ''' Property JSON for the row currently being built; GetViolations overwrites it on every joined
    ''' row just before calling PushRecipientsToDataTable.
    ''' </summary>
    Private _joProperty As JObject = Nothing
    ''' <summary>
    ''' The Ja* arrays hold parsed UDF values and the *Dt lists hold UDF definitions, one pair per
    ''' target. Each stays Nothing unless GetViolations loaded it, and
    ''' PopulateCommonRecipientColumns skips a target whose definition list is Nothing.
    ''' </summary>
    Private _jaTenantUdfs As JArray = Nothing
    Private _tenantUdfsDt As IList(Of UserDefinedFields) = Nothing
    Private _udfListingHelper As UdfListingHelper = Nothing
    Private _jaPropertyUdfs As JArray = Nothing
    Private _propertyUdfsDt As IList(Of UserDefinedFields) = Nothing
    Private _jaUnitUdfs As JArray = Nothing
    Private _unitUdfsDt As IList(Of UserDefinedFields) = Nothing


    Public Sub New(RestURL As String, APIToken As String, PropertyIDs As List(Of Properties), AddressTypeID As Integer, UseContactAddress As Boolean, ContactEnvelopOption As ContactEnvelopOption)
        _RestURL = RestURL
        _APIToken = APIToken
        _PropertyIDs = PropertyIDs
        _AddressTypeID = AddressTypeID
        _UseContactAddress = UseContactAddress
        _ContactEnvelopOption = ContactEnvelopOption
        ' The UDF helper shares this instance's URL, token and property list.
        _udfListingHelper = New UdfListingHelper(RestURL, APIToken, PropertyIDs)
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

    Protected ReadOnly Property JoProperty As JObject
        Get
            Return _joProperty
        End Get
    End Property

    Protected ReadOnly Property JaTenantUdfs As JArray
        Get
            Return _jaTenantUdfs
        End Get
    End Property

    Protected ReadOnly Property TenantUdfsDt As IList(Of UserDefinedFields)
        Get
            Return _tenantUdfsDt
        End Get
    End Property

    Protected ReadOnly Property UdfHelper As UdfListingHelper
        Get
            Return _udfListingHelper
        End Get
    End Property

    Protected ReadOnly Property JaPropertyUdfs As JArray
        Get
            Return _jaPropertyUdfs
        End Get
    End Property

    Protected ReadOnly Property PropertyUdfsDt As IList(Of UserDefinedFields)
        Get
            Return _propertyUdfsDt
        End Get
    End Property

    Protected ReadOnly Property JaUnitUdfs As JArray
        Get
            Return _jaUnitUdfs
        End Get
    End Property

    Protected ReadOnly Property UnitUdfsDt As IList(Of UserDefinedFields)
        Get
            Return _unitUdfsDt
        End Get
    End Property

    Protected Function GenerateTable() As DataTable
        ' Fixed columns come first in this order, then any subclass columns; UDF columns are
        ' appended later by MapTargetUdfs inside GetViolations.
        Dim dt As New DataTable
        dt.Columns.Add("Property", Type.GetType("System.String"))
        dt.Columns.Add("Owner", Type.GetType("System.String"))
        dt.Columns.Add("Unit", Type.GetType("System.String"))
        dt.Columns.Add("TenantID", Type.GetType("System.Int32"))
        dt.Columns.Add("LastName", Type.GetType("System.String"))
        dt.Columns.Add("FirstName", Type.GetType("System.String"))
        dt.Columns.Add("Resident", Type.GetType("System.String"))
        dt.Columns.Add("Street", Type.GetType("System.String"))
        dt.Columns.Add("City", Type.GetType("System.String"))
        dt.Columns.Add("State", Type.GetType("System.String"))
        dt.Columns.Add("ZIP", Type.GetType("System.String"))
        dt.Columns.Add("OwnerID", Type.GetType("System.Int32"))
        dt.Columns.Add("PropertyID", Type.GetType("System.Int32"))
        dt.Columns.Add("UnitID", Type.GetType("System.Int32"))
        dt.Columns.Add("LeaseStartDate", Type.GetType("System.DateTime"))
        dt.Columns.Add("LeaseEndDate", Type.GetType("System.DateTime"))
        dt.Columns.Add("UnitTypeName", Type.GetType("System.String"))
        dt.Columns.Add("IsOtherRentableItem", Type.GetType("System.Boolean"))
        dt.Columns.Add("StatementMethod", Type.GetType("System.String"))
        dt.Columns.Add("Status", Type.GetType("System.String"))
        dt.Columns.Add("Color", Type.GetType("System.String"))
        dt.Columns.Add("ViolationID", Type.GetType("System.Int32"))
        dt.Columns.Add("ViolationCodeID", Type.GetType("System.Int32"))
        dt.Columns.Add("ViolationCode", Type.GetType("System.String"))
        dt.Columns.Add("ViolationCategoryID", Type.GetType("System.Int32"))
        dt.Columns.Add("ViolationCategoryName", Type.GetType("System.String"))
        dt.Columns.Add("ViolationDate", Type.GetType("System.DateTime"))
        dt.Columns.Add("CurrentStageID", Type.GetType("System.Int32"))
        dt.Columns.Add("CurrentStageName", Type.GetType("System.String"))
        dt.Columns.Add("CurrentStageDueDate", Type.GetType("System.DateTime"))
        dt.Columns.Add("CurrentStageIsCommunicationSent", Type.GetType("System.Boolean"))
        dt.Columns.Add("CurrentStageTemplateID", Type.GetType("System.Int32"))
        dt.Columns.Add("CurrentStageLetterTemplateName", Type.GetType("System.String"))
        dt.Columns.Add("Description", Type.GetType("System.String"))
        dt.Columns.Add("ResolveAction", Type.GetType("System.String"))
        dt.Columns.Add("CCRReference", Type.GetType("System.String"))
        dt.Columns.Add("InternalNotes", Type.GetType("System.String"))
        dt.Columns.Add("CloseDate", Type.GetType("System.DateTime"))
        dt.Columns.Add("IsClosed", Type.GetType("System.Boolean"))
        ' Subclasses add their own columns here, so rows they fill in PushRecipientsToDataTable
        ' can use them.
        AddCustomColumns(dt)
        Return dt
    End Function
    Protected MustOverride Sub AddCustomColumns(ByRef table As DataTable)

    Public Function GetViolations(Parms As RenriBex.Violations.GetViolationsParms, IncludeUDFs As IList(Of UdfListingHelper.UdfColMapKey)) As Tuple(Of DataTable, Dictionary(Of String, UserDefinedFields))
        'get the columns
        Dim dt = GenerateTable()

        'figure out the udfs to include
        Dim udfsByTarget = IncludeUDFs.GroupBy(Function(x) x.Target).ToDictionary(Function(g) g.Key, Function(g) g.Select(Function(x) New UserDefinedFields With {.UserDefinedFieldID = x.ID}).ToList)


        ' A target with no requested UDFs gets an empty list rather than a missing key.
        Dim propUDFs = If(udfsByTarget.ContainsKey(UdfListingHelper.UdfColMapKey.TargetType.Property), udfsByTarget(UdfListingHelper.UdfColMapKey.TargetType.Property), New List(Of UserDefinedFields))
        Dim tenantUDFs = If(udfsByTarget.ContainsKey(UdfListingHelper.UdfColMapKey.TargetType.Tenant), udfsByTarget(UdfListingHelper.UdfColMapKey.TargetType.Tenant), New List(Of UserDefinedFields))
        Dim unitUDFs = If(udfsByTarget.ContainsKey(UdfListingHelper.UdfColMapKey.TargetType.Unit), udfsByTarget(UdfListingHelper.UdfColMapKey.TargetType.Unit), New List(Of UserDefinedFields))

        'first get the violations
        Dim violationsApi As New Violations
        Dim rmObj = violationsApi.GetViolations(RestURL, APIToken, Parms)

        Dim propCall As PFDataResponse
        Dim recipientsCall As PFDataResponse

        propCall = GetProperties()
        ' One TenantID entry per violation, so a tenant with several violations appears several
        ' times in this list.
        Dim alTenantIDsRaw = (From x In rmObj.ValueList Select New Tenants With {.TenantID = x.TenantID}).ToList
        recipientsCall = GetRecipientsForViolations(alTenantIDsRaw)

        Dim alUnitIDs = (From x In rmObj.ValueList Select New Units With {.UnitID = x.UnitID}).ToList
        Dim alPropertyIDs = (From x In rmObj.ValueList Select New Properties With {.PropertyID = x.PropertyID}).ToList

        Dim udfJoiner As New Tenants
        ' Each helper returns a pair of tasks: Item1 loads the field definitions and Item2 loads
        ' the values.
        Dim tasks = UdfHelper.GetTenantUdfsTasks(alTenantIDsRaw, tenantUDFs)
        Dim tenantUdfsTask = tasks.Item1
        Dim tenantUdfValuesTask = tasks.Item2
        tasks = UdfHelper.GetPropertyUdfsTasks(propUDFs)
        Dim propertyUdfsTask = tasks.Item1
        Dim propertyUdfValuesTask = tasks.Item2
        Dim u As New Units
        ' The unit definitions are fetched only when unit UDFs were requested; otherwise the task
        ' yields Nothing, and that later skips unit column mapping and value application.
        Dim unitUdfsTask = System.Threading.Tasks.Task.Run(Function()
                                                               If unitUDFs.Count Then
                                                                   Return u.GetUserDefinedFieldList(RestURL, APIToken)
                                                               End If
                                                               Return Nothing
                                                           End Function)
        ' Unit values are requested regardless of whether unit UDFs were asked for.
        Dim unitUdfValuesTask = System.Threading.Tasks.Task.Run(Function()
                                                                    Return u.GetUserDefinedValues(RestURL, APIToken, alUnitIDs, unitUDFs)
                                                                End Function)
        Dim unitUdfValuesResp = unitUdfValuesTask.Result
        ' All six tasks must finish before their results are read into the shared fields below.
        System.Threading.Tasks.Task.WaitAll(tenantUdfsTask, tenantUdfValuesTask, propertyUdfsTask, propertyUdfValuesTask, unitUdfsTask, unitUdfValuesTask)
        _tenantUdfsDt = tenantUdfsTask.Result
        _propertyUdfsDt = propertyUdfsTask.Result
        _unitUdfsDt = unitUdfsTask.Result
        Dim tenantUdfValuesResp = tenantUdfValuesTask.Result
        Dim propertyUdfValuesResp = propertyUdfValuesTask.Result

        ' Re-keys the helper's UdfColMap by each UDF's Name, which is used as the column name, and
        ' pairs it with the table. A Nothing map gives a Nothing dictionary, and two UDFs sharing
        ' a name would make ToDictionary throw.
        Dim mapColumns = Function(data As DataTable, map As Dictionary(Of UdfListingHelper.UdfColMapKey, UserDefinedFields)) As Tuple(Of DataTable, Dictionary(Of String, UserDefinedFields))
                             Dim dictUdfsByCol As Dictionary(Of String, UserDefinedFields) = Nothing
                             If Not map Is Nothing Then
                                 dictUdfsByCol = (From udf In map Select New With {.ColumnName = udf.Value.Name, .Map = udf.Value}).ToDictionary(Function(k) k.ColumnName, Function(v) v.Map)
                             End If
                             Return New Tuple(Of DataTable, Dictionary(Of String, UserDefinedFields))(data, dictUdfsByCol)
                         End Function

        Dim earlyData As JArray = Nothing
        ' An empty property result ends the call early and returns a table with only the fixed and
        ' custom columns and no rows, since no UDF columns have been mapped yet.
        If Not String.IsNullOrEmpty(propCall.ReturnDataAsJSON) Then
            earlyData = JArray.Parse(propCall.ReturnDataAsJSON)
        Else
            Return mapColumns(dt, _udfListingHelper.UdfColMap)
        End If
        Dim recipients As JArray = Nothing
        ' The recipients call must report ReturnCode 0 and return data, or the same empty table is
        ' returned.
        If recipientsCall.ReturnCode = 0 And Not String.IsNullOrEmpty(recipientsCall.ReturnDataAsJSON) Then
            recipients = JArray.Parse(recipientsCall.ReturnDataAsJSON)
        Else
            Return mapColumns(dt, _udfListingHelper.UdfColMap)
        End If

        'grok tenant udfs
        If Not String.IsNullOrEmpty(tenantUdfValuesResp.ReturnDataAsJSON) AndAlso Not TenantUdfsDt Is Nothing Then
            _jaTenantUdfs = JArray.Parse(tenantUdfValuesResp.ReturnDataAsJSON)
        End If
        If Not TenantUdfsDt Is Nothing Then
            ' This adds the tenant UDF columns to dt, which must happen before any row is pushed.
            UdfHelper.MapTargetUdfs(UdfListingHelper.UdfColMapKey.TargetType.Tenant, tenantUDFs, TenantUdfsDt, dt)
        End If

        'grok property udfs
        If Not String.IsNullOrEmpty(propertyUdfValuesResp.ReturnDataAsJSON) AndAlso Not PropertyUdfsDt Is Nothing Then
            _jaPropertyUdfs = JArray.Parse(propertyUdfValuesResp.ReturnDataAsJSON)
        End If
        If Not PropertyUdfsDt Is Nothing Then
            UdfHelper.MapTargetUdfs(UdfListingHelper.UdfColMapKey.TargetType.Property, propUDFs, PropertyUdfsDt, dt)
        End If

        'grok unit udfs
        If Not UnitUdfsDt Is Nothing Then
            UdfHelper.MapTargetUdfs(UdfListingHelper.UdfColMapKey.TargetType.Unit, unitUDFs, UnitUdfsDt, dt)
        End If
        If Not String.IsNullOrEmpty(unitUdfValuesResp.ReturnDataAsJSON) AndAlso Not UnitUdfsDt Is Nothing Then
            _jaUnitUdfs = JArray.Parse(unitUdfValuesResp.ReturnDataAsJSON)
        End If

        'create data table rows for each lease(potentially multiple) in the query above
        Dim violation As Violations
        Dim joRecipient As JObject
        ' Inner joins: a violation whose TenantID has no recipient, or whose recipient's
        ' PropertyID has no property, gets no row. A TenantID listed by two recipients gives that
        ' violation two rows.
        For Each joined In (From vn In rmObj.ValueList
                            Join tn In recipients On vn.TenantID Equals tn.Value(Of Integer)("TenantID")
                            Join pr In earlyData On tn.Value(Of Integer)("PropertyID") Equals pr.Value(Of Integer)("PropertyID")
                            Select vn, tn, pr)
            violation = joined.vn
            joRecipient = joined.tn
            ' Set before the push, because PopulateCommonRecipientColumns reads the owner and
            ' property name from JoProperty.
            _joProperty = joined.pr
            PushRecipientsToDataTable(dt, violation, joRecipient)
        Next
        ' Sorting goes through a DataView into a new table, ordered by Owner, then Property, then
        ' Unit. For example, owner "A" rows come before owner "B" rows even when B's property name
        ' sorts first.
        Dim sdt As DataTable = New DataView(dt) With {.Sort = "Owner, Property, Unit"}.ToTable
        Return mapColumns(sdt, _udfListingHelper.UdfColMap)
    End Function
    ''' <summary>
    ''' Posts a property search limited to the configured property IDs and copies the typed result
    ''' back into ReturnDataAsJSON, so GetViolations can parse it as a JArray and join on
    ''' PropertyID.
    ''' </summary>
    Private Function GetProperties() As PFDataResponse(Of PropertyInfo)
        Dim rm As New RentManagerAPIHelper

        Dim pr As PFDataResponse(Of PropertyInfo)
        pr = New PFDataResponse(Of PropertyInfo)()
        Dim filter As String = String.Empty
        ' With no configured properties, no filter expression is sent; otherwise the filter reads
        ' "PropertyID,in,(...)" and the trailing semicolon is trimmed off.
        If PropertyIDs.Count > 0 Then
            filter = "PropertyID,in,(" & Properties.ConvertPropertyListToString(PropertyIDs) & ");"
        End If
        ' Embedding PrimaryOwner is what makes PrimaryOwner.Name available in the result.
        Dim opt As New RentManagerAPIHelper.GetOptionsModel With {
            .Embeds = "PrimaryOwner",
            .Fields = "PrimaryOwner.Name,PrimaryOwnerID,PropertyID,ShortName",
            .FilterExpression = filter.TrimEnd(";"c)
        }

        Dim restCall As String = "/Properties/Search"

        pr = rm.PostRentManagerData(Of PropertyInfo)(RestURL, APIToken, restCall, opt)
        ' A Nothing ValueList becomes an empty string, which makes GetViolations return its empty
        ' table.
        If Not pr.ValueList Is Nothing Then
            pr.ReturnDataAsJSON = Newtonsoft.Json.JsonConvert.SerializeObject(pr.ValueList)
        Else
            pr.ReturnDataAsJSON = String.Empty
        End If
        Return pr
    End Function

    ''' <summary>
    ''' Chooses one address token from either the contact or the recipient, and returns Nothing when
    ''' no entry qualifies.
    ''' </summary>
    Protected Function GetAddressByAddressType(joContact As JObject, joRecipient As JObject) As JToken
        ' A missing contact falls back to the recipient, so UseContactAddress then reads the
        ' recipient's own addresses.
        If joContact Is Nothing Then joContact = joRecipient
        Dim myAddress As JToken = Nothing
        ' Any nonzero AddressTypeID converts to True and selects by type; zero selects the primary
        ' address instead.
        If AddressTypeID Then
            If UseContactAddress Then
                ' The ID is compared as text, so AddressTypeID 3 matches an entry whose
                ' AddressTypeID reads "3". The first match wins.
                myAddress = joContact("Addresses").FirstOrDefault(Function(x) CStr(x("AddressTypeID")) = AddressTypeID.ToString)
            Else
                myAddress = joRecipient("Addresses").FirstOrDefault(Function(x) CStr(x("AddressTypeID")) = AddressTypeID.ToString)
            End If
        Else
            If UseContactAddress Then
                ' An entry without an IsPrimary key counts as not primary.
                myAddress = joContact("Addresses").FirstOrDefault(Function(x) If(x("IsPrimary"), False))
            Else
                myAddress = joRecipient("Addresses").FirstOrDefault(Function(x) If(x("IsPrimary"), False))
            End If
        End If
        Return myAddress
    End Function


    ''' <summary>
    ''' Fills the columns shared by every listing from the recipient, the address, the current
    ''' JoProperty and the violation, then applies each loaded UDF target to the row.
    ''' </summary>
    Protected Sub PopulateCommonRecipientColumns(ByRef row As DataRow, joRecipient As JObject, violation As Violations, jtAddress As JToken)
        Dim joColor As JToken = Nothing
        row("TenantID") = joRecipient("TenantID")
        row("PropertyID") = joRecipient("PropertyID")
        row("TenantID") = joRecipient("TenantID")
        ' A missing or empty statement method is stored as "UseSystemDefault".
        If Not IsNothing(joRecipient("StatementMethod")) AndAlso Not String.IsNullOrEmpty(joRecipient("StatementMethod")) Then
            row("StatementMethod") = joRecipient("StatementMethod")
        Else
            row("StatementMethod") = "UseSystemDefault"
        End If
        ' A missing color, or one without a name, is written as "Default".
        ' A tenant without a color comes back with Color as a JSON null.
        If TypeOf joRecipient("Color") Is JObject Then
            joColor = joRecipient("Color")
            If Not IsNothing(joColor("Name")) AndAlso Not String.IsNullOrEmpty(joColor("Name")) Then
                row("Color") = joColor("Name")
            Else
                row("Color") = "Default"
            End If
        Else
            row("Color") = "Default"
        End If
        ' With no address, all four address columns get empty strings rather than DBNull.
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

        If Not IsNothing(JoProperty) Then
            row("Property") = JoProperty("ShortName")
            row("OwnerID") = JoProperty("PrimaryOwnerID")
            row("Owner") = JoProperty("PrimaryOwner")("Name")
        Else
            row("Property") = String.Empty
            row("OwnerID") = String.Empty
            row("Owner") = String.Empty
        End If
        row("UnitID") = violation.UnitID
        ' A violation without a unit gets DBNull in Unit, while UnitID is still copied.
        row("Unit") = If(violation.Unit Is Nothing, DBNull.Value, violation.Unit.Name)

        row("ViolationID") = violation.ViolationID
        row("ViolationCodeID") = violation.ViolationCodeID
        row("ViolationCode") = violation.ViolationCode?.Code
        row("ViolationCategoryID") = violation.ViolationCategoryID
        row("ViolationCategoryName") = violation.ViolationCategory?.Name
        row("ViolationDate") = violation.ViolationDate
        ' When there is no current stage, all six stage columns are set to DBNull together.
        row("CurrentStageID") = If(violation.CurrentStage Is Nothing, DBNull.Value, violation.CurrentStage.ViolationStageID)
        row("CurrentStageIsCommunicationSent") = If(violation.CurrentStage Is Nothing, DBNull.Value, violation.CurrentStage.IsCommunicationSent)
        row("CurrentStageName") = If(violation.CurrentStage Is Nothing, DBNull.Value, violation.CurrentStage.Name)
        row("CurrentStageDueDate") = If(violation.CurrentStage Is Nothing, DBNull.Value, violation.CurrentStage.DueDate)
        row("CurrentStageTemplateID") = If(violation.CurrentStage Is Nothing, DBNull.Value, violation.CurrentStage.LetterTemplateID)
        row("CurrentStageLetterTemplateName") = If(violation.CurrentStage Is Nothing, DBNull.Value, violation.CurrentStage.LetterTemplateName)

        row("Description") = violation.Description
        row("ResolveAction") = violation.ResolveAction
        row("CCRReference") = violation.CCRReference

        row("InternalNotes") = violation.InternalNotes
        ' An open violation with no close date stores DBNull.
        row("CloseDate") = If(violation.CloseDate.HasValue, violation.CloseDate.Value, DBNull.Value)

        row("IsClosed") = violation.IsClosed


        ' Each target's values are applied only when its definitions were loaded; the matching
        ' value array may still be Nothing if the values response was empty.
        If Not PropertyUdfsDt Is Nothing Then UdfHelper.ApplyUdfMap(row, UdfListingHelper.UdfColMapKey.TargetType.Property, JaPropertyUdfs, PropertyUdfsDt)

        If Not TenantUdfsDt Is Nothing Then
            UdfHelper.ApplyUdfMap(row, UdfListingHelper.UdfColMapKey.TargetType.Tenant, JaTenantUdfs, TenantUdfsDt)
        End If
        If Not UnitUdfsDt Is Nothing Then UdfHelper.ApplyUdfMap(row, UdfListingHelper.UdfColMapKey.TargetType.Unit, JaUnitUdfs, UnitUdfsDt)

    End Sub

    ''' <summary>
    ''' Subclasses fetch the recipient records for the given tenants. GetViolations expects JSON
    ''' objects with TenantID and PropertyID keys and a ReturnCode of 0.
    ''' </summary>
    Protected MustOverride Function GetRecipientsForViolations(tenantIDs As IList(Of RenriBex.Tenants)) As PFDataResponse
    ''' <summary>
    ''' Called once per joined row after JoProperty has been set, and expected to add the row to dt.
    ''' </summary>
    Protected MustOverride Sub PushRecipientsToDataTable(ByRef dt As DataTable, violation As Violations, joRecipient As JObject)
End Class
