Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Base for eviction report listings. GetEvictions builds the shared columns and joins the
''' data. Derived classes choose the recipients, add their own columns and write each row. An
''' instance holds per-row state while GetEvictions runs, so two calls on one instance at once
''' would overwrite each other's state.
''' </summary>
Public MustInherit Class RentManagerEvictionListing

#Region " Members "
    Private _RestURL As String
    Private _APIToken As String
    Private _PropertyIDs As List(Of Properties)
    ''' <summary>
    ''' Zero means no address type was chosen, so the recipient's primary address is used
    ''' instead.
    ''' </summary>
    Private _AddressTypeID As Integer
    ' Address origin: the contact's addresses (True) or the recipient's addresses (False)
    Private _UseContactAddress As Boolean
    Private _ContactEnvelopOption As ContactEnvelopOption

    ' Custom data
    ' Since statement methods are not straightforward (contact statement methods
    ' can be overridden by leases) we'll need the JO from 
    ' our list of properties and from leases that belong to the tenant.  
    ' We could get away from having to keep lease data, but to be honest we get
    ' important data out of a lease that we can bypass an additional fetch of 
    ' data for each tenant/lease.
    Private _joProperty As JObject = Nothing
    ''' <summary>
    ''' Both hold the current joined row only. GetEvictions sets them just before each
    ''' PushRecipientsToDataTable call, and they keep the last row's values afterwards.
    ''' </summary>
    Private _joLease As JObject = Nothing

    Private _jaTenantUdfs As JArray = Nothing
    ''' <summary>
    ''' Stays Nothing when no UDF definitions came back for tenants. Every UDF step for tenants
    ''' is skipped in that case.
    ''' </summary>
    Private _tenantUdfsDt As IList(Of UserDefinedFields) = Nothing

    ' Helper class used to fetch and process UDF columns.
    Private _udfListingHelper As UdfListingHelper = Nothing

    ' Property UDFs to display
    Private _jaPropertyUdfs As JArray = Nothing
    ''' <summary>
    ''' Nothing means property UDF columns are neither added nor filled.
    ''' </summary>
    Private _propertyUdfsDt As IList(Of UserDefinedFields) = Nothing

    ' Unit UDFs to display   
    Private _jaUnitUdfs As JArray = Nothing
    ''' <summary>
    ''' Only fetched when unit UDFs were requested. Otherwise it stays Nothing and unit UDF
    ''' handling is skipped.
    ''' </summary>
    Private _unitUdfsDt As IList(Of UserDefinedFields) = Nothing

    ' Eviction UDFs to display
    Private _jaEvictionUdfs As JArray = Nothing
    Private _evictionUdfsDt As IList(Of UserDefinedFields) = Nothing
#End Region
#Region " Properties "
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
    Protected Property PropertyIDs As List(Of Properties)
        Get
            Return _PropertyIDs
        End Get
        Set(ByVal value As List(Of Properties))
            _PropertyIDs = value
        End Set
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

    Protected ReadOnly Property JoLease As JObject
        Get
            Return _joLease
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
    Protected ReadOnly Property JaEvictionUdfs As JArray
        Get
            Return _jaEvictionUdfs
        End Get
    End Property
    Protected ReadOnly Property EvictionUdfsDt As IList(Of UserDefinedFields)
        Get
            Return _evictionUdfsDt
        End Get
    End Property
#End Region
#Region " Methods "

    ''' <summary>
    ''' The helper gets the property list passed in here. Assigning PropertyIDs later changes
    ''' the property fetch filter but not the list the helper already holds.
    ''' </summary>
    Public Sub New(ByVal RestURL As String, ByVal APIToken As String, ByVal PropertyIDs As List(Of Properties), ByVal AddressTypeID As Integer, ByVal UseContactAddress As Boolean, ByVal ContactEnvelopOption As ContactEnvelopOption)
        _RestURL = RestURL
        _APIToken = APIToken
        Me.PropertyIDs = PropertyIDs
        _AddressTypeID = AddressTypeID
        _UseContactAddress = UseContactAddress
        _ContactEnvelopOption = ContactEnvelopOption

        _udfListingHelper = New UdfListingHelper(RestURL, APIToken, PropertyIDs)

    End Sub

    Protected Class PrimaryOwner
        Public Property Name As String
    End Class

    Protected Class PropertyInfo
        Public Property PrimaryOwner As RentManagerEvictionListing.PrimaryOwner
        Public Property PropertyID As Integer
        Public Property PrimaryOwnerID As Integer
        Public Property ShortName As String
    End Class

    ''' <summary>
    ''' Runs after the base columns are added, so custom columns come after them. Reusing a base
    ''' column name makes DataTable throw.
    ''' </summary>
    Protected MustOverride Sub AddCustomColumns(ByRef table As DataTable)

    ''' <summary>
    ''' Template method for getting recipients for evictions.
    ''' </summary>
    ''' <param name="tenantIDs">List of tenant with evictions. </param>
    ''' <returns>A json string of items with tenantId and recipient.</returns>
    ''' <remarks>These can be contact or tenant info objects.</remarks>
    Protected MustOverride Function GetRecipientsForEvictions(ByVal tenantIDs As IList(Of Tenants)) As PFDataResponse

    ''' <summary>
    ''' Called once per joined eviction, tenant, lease and property. JoProperty and JoLease
    ''' already point at that row's property and lease.
    ''' </summary>
    Protected MustOverride Sub PushRecipientsToDataTable(ByRef dt As DataTable, ByVal eviction As Evictions, ByVal joRecipient As JObject)

    ''' <summary>
    ''' Column types are fixed here, so every value written to a row must convert to the
    ''' column's type. UDF columns are appended later in GetEvictions, only when definitions
    ''' exist.
    ''' </summary>
    Protected Function GenerateTable() As DataTable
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

        ' Eviction info 
        dt.Columns.Add("EvictionID", Type.GetType("System.Int32"))
        dt.Columns.Add("CustomerID", Type.GetType("System.Int32"))
        dt.Columns.Add("EvictionReasonID", Type.GetType("System.Int32"))
        dt.Columns.Add("EvictionWorkFlowID", Type.GetType("System.Int32"))
        dt.Columns.Add("CurrentStageID", Type.GetType("System.Int32"))
        dt.Columns.Add("StartDate", Type.GetType("System.DateTime"))
        dt.Columns.Add("CurrentStageStartDate", Type.GetType("System.DateTime"))
        dt.Columns.Add("NoticeDate", Type.GetType("System.DateTime"))
        dt.Columns.Add("DateSentToAttorney", Type.GetType("System.DateTime"))
        dt.Columns.Add("EvictionFiledDate", Type.GetType("System.DateTime"))
        dt.Columns.Add("CourtDate", Type.GetType("System.DateTime"))
        dt.Columns.Add("WritDate", Type.GetType("System.DateTime"))
        dt.Columns.Add("VacateDate", Type.GetType("System.DateTime"))
        dt.Columns.Add("LockoutDate", Type.GetType("System.DateTime"))
        dt.Columns.Add("CloseDate", Type.GetType("System.DateTime"))
        dt.Columns.Add("CaseNumber", Type.GetType("System.String"))
        dt.Columns.Add("JudgementAmount", Type.GetType("System.Decimal"))
        dt.Columns.Add("EvictionOutcomeID", Type.GetType("System.Int32"))
        dt.Columns.Add("EvictionReasonName", Type.GetType("System.String"))
        dt.Columns.Add("EvictionReasonDescription", Type.GetType("System.String"))
        dt.Columns.Add("EvictionWorkflowStageName", Type.GetType("System.String"))
        dt.Columns.Add("EvictionWorkflowStageLetterTemplateID", Type.GetType("System.Int32"))
        dt.Columns.Add("EvictionWorkflowStageLetterTemplateName", Type.GetType("System.String"))

        'Add additional custom columns
        AddCustomColumns(dt)

        Return dt
    End Function


    ''' <summary>
    ''' Serves up a list of Evictions and various related properties
    ''' </summary>
    ''' <param name="Parms">Eviction filter parameters.</param>
    ''' <param name="IncludeUDFs">List of user defined fields by entity.</param>
    ''' <returns>Eviction data table and a dictionary of Evictions user defined field to column mapping.</returns>
    ''' <remarks>Different listings need significantly different data so we're going to keep the core function monolithic.
    ''' Use GenerateTable() and add the additional columns in the derived call.
    ''' </remarks>
    Public Function GetEvictions(ByVal Parms As Evictions.GetEvictionsParms,
                               ByVal IncludeUDFs As IList(Of UdfListingHelper.UdfColMapKey)) _
        As Tuple(Of DataTable, Dictionary(Of String, UserDefinedFields))

        Dim dt As DataTable = GenerateTable()
        Dim propertyResponse As PFDataResponse

        'We need to resolve property UDFs first then set working DT with property columns.
        'The working Dt with property columns is used for type coversion historically.
        Dim udfMap As Dictionary(Of UdfListingHelper.UdfColMapKey.TargetType, List(Of UserDefinedFields)) =
            IncludeUDFs.GroupBy(Function(x) x.Target).ToDictionary(Function(g) g.Key, Function(g) g.Select(Function(x) New UserDefinedFields() With {.UserDefinedFieldID = x.ID}).ToList())

        ' A target with no requested UDFs gets an empty List rather than Nothing. The later
        ' DirectCast of unitUdfs to List needs it to stay a List.
        Dim propertyUdfs As IList(Of UserDefinedFields) = If(udfMap.ContainsKey(UdfListingHelper.UdfColMapKey.TargetType.Property),
                                                    udfMap(UdfListingHelper.UdfColMapKey.TargetType.Property), New List(Of UserDefinedFields))

        Dim tenantUdfs As IList(Of UserDefinedFields) = If(udfMap.ContainsKey(UdfListingHelper.UdfColMapKey.TargetType.Tenant),
                                                    udfMap(UdfListingHelper.UdfColMapKey.TargetType.Tenant), New List(Of UserDefinedFields))

        Dim unitUdfs As IList(Of UserDefinedFields) = If(udfMap.ContainsKey(UdfListingHelper.UdfColMapKey.TargetType.Unit),
                                                    udfMap(UdfListingHelper.UdfColMapKey.TargetType.Unit), New List(Of UserDefinedFields))

        Dim evictionUdfs As IList(Of UserDefinedFields) = If(udfMap.ContainsKey(UdfListingHelper.UdfColMapKey.TargetType.Eviction),
                                                    udfMap(UdfListingHelper.UdfColMapKey.TargetType.Eviction), New List(Of UserDefinedFields))

        Dim e As New Evictions
        ' Get evictions
        Dim evictionResponse As PFDataResponse(Of Evictions) = e.GetEvictions(RestURL, APIToken, Parms)

        ' Fetch the properties info which we'll need for DT column initialization (property udfs).
        propertyResponse = GetProperties()

        ' One entry per eviction, so a tenant with several evictions shows up more than once.
        Dim tenants As List(Of Tenants) = evictionResponse.ValueList.Select(Function(x) x.Tenant).ToList()

        'We need tenant recipients to get their UDFs
        Dim recipientResponse As PFDataResponse = GetRecipientsForEvictions(tenants)

        Dim leasesForTenants As New Leases
        Dim leasesTask As Task(Of PFDataResponse) =
            Task.Run(Function()
                         Dim leasesResponse As PFDataResponse
                         If tenants IsNot Nothing Then
                             leasesResponse = leasesForTenants.GetLeasesForTenants(RestURL, APIToken, tenants, True)
                         Else
                             leasesResponse = New PFDataResponse
                         End If
                         Return leasesResponse
                     End Function)

        Dim tenantInfo As New Tenants

        Dim tenantUdfsTasks As (Task(Of IList(Of UserDefinedFields)), Task(Of PFDataResponse)) = UdfHelper.GetTenantUdfsTasks(tenants, tenantUdfs)

        'Resolve UDFs tasks for all the UDF targets for this listing
        Dim propertyUdfsTasks As (Task(Of IList(Of UserDefinedFields)), Task(Of PFDataResponse)) = UdfHelper.GetPropertyUdfsTasks(propertyUdfs)
        Dim evictionUdfsTasks As (Task(Of IList(Of UserDefinedFields)), Task(Of PFDataResponse)) = UdfHelper.GetEvictionUdfsTasks(evictionResponse.ValueList, evictionUdfs)

        'Unit udf def task will be needed if unit udfs are part of the udf map
        Dim unitsTenantInfo As New Units
        ' Skips the definition fetch when no unit UDFs were requested. The Nothing result then
        ' turns off unit UDF mapping further down.
        Dim unitUdfDefsTask As Task(Of IList(Of UserDefinedFields)) = Task.Run(Function()
                                                                                   If unitUdfs.Count <> 0 Then
                                                                                       Return unitsTenantInfo.GetUserDefinedFieldList(RestURL, APIToken)
                                                                                   Else
                                                                                       Return Nothing
                                                                                   End If
                                                                               End Function)

        ' Every Result below is read only after this wait. A faulted task makes WaitAll throw
        ' an AggregateException, which leaves GetEvictions.
        Task.WaitAll(leasesTask, tenantUdfsTasks.Item1, tenantUdfsTasks.Item2, propertyUdfsTasks.Item1, propertyUdfsTasks.Item2, unitUdfDefsTask, evictionUdfsTasks.Item1, evictionUdfsTasks.Item2)

        ' This will update working table with UDF property columns.
        _tenantUdfsDt = tenantUdfsTasks.Item1.Result
        _propertyUdfsDt = propertyUdfsTasks.Item1.Result
        _unitUdfsDt = unitUdfDefsTask.Result
        _evictionUdfsDt = evictionUdfsTasks.Item1.Result


        Dim tenantLeasesResponse As PFDataResponse = leasesTask.Result
        Dim contactUdfsResponse As PFDataResponse = tenantUdfsTasks.Item2.Result
        Dim propertyUdfsResponse As PFDataResponse = propertyUdfsTasks.Item2.Result
        'Get the target udf values response to map the actual target ids here
        Dim evictionUdfsResponse As PFDataResponse = evictionUdfsTasks.Item2.Result

        ' Re-keys the UDF column map by column name for the caller. Two UDFs with the same
        ' Name make ToDictionary throw. A Nothing map gives a Nothing dictionary.
        Dim toResult = Function(data As DataTable, map As Dictionary(Of UdfListingHelper.UdfColMapKey, UserDefinedFields)) As Tuple(Of DataTable, Dictionary(Of String, UserDefinedFields))
                           Dim columns As Dictionary(Of String, UserDefinedFields) = Nothing
                           If map IsNot Nothing Then
                               columns = map.Select(Function(udf) New With {.ColumnName = udf.Value.Name, .Map = udf.Value}).ToDictionary(Function(k) k.ColumnName, Function(v) v.Map)
                           End If
                           Return New Tuple(Of DataTable, Dictionary(Of String, UserDefinedFields))(data, columns)
                       End Function

        ' Latest lease for each tenant
        Dim jaLatestLeases As New JArray()

        If Not String.IsNullOrEmpty(tenantLeasesResponse?.ReturnDataAsJSON) Then
            Try
                Dim leasesArray As JArray = JArray.Parse(tenantLeasesResponse.ReturnDataAsJSON)
                ' Leases with a missing or null TenantID get key -1 and are dropped.
                For Each tenantGroup In leasesArray.GroupBy(Function(x) If(x("TenantID") IsNot Nothing AndAlso x("TenantID").Type <> JTokenType.Null, x.Value(Of Integer)("TenantID"), -1))
                    If tenantGroup.Key <> -1 Then
                        ' Keeps the lease with the newest StartDate. A null StartDate counts
                        ' as DateTime.MinValue, so it loses to any dated lease. On equal dates
                        ' the first lease in response order wins, because the ordering is
                        ' stable.
                        Dim leaseJToken As JToken = tenantGroup.OrderByDescending(Function(x) If(x("StartDate") IsNot Nothing AndAlso x("StartDate").Type <> JTokenType.Null, x.Value(Of DateTime)("StartDate"), DateTime.MinValue)).FirstOrDefault()
                        If leaseJToken IsNot Nothing Then
                            jaLatestLeases.Add(leaseJToken)
                        End If
                    End If
                Next
            Catch ex As Exception
                ' Anything for now...
                jaLatestLeases = New JArray()
            End Try
        End If
        ' Treat like the list was empty.   Should not be but let's see how this is working out.
        If jaLatestLeases.Count = 0 Then Return toResult(dt, UdfHelper.UdfColMap)

        Dim jaTenantInfo As JArray
        ' A nonzero ReturnCode or empty data from the recipient lookup ends the listing with
        ' no rows.
        If recipientResponse.ReturnCode = 0 AndAlso Not String.IsNullOrEmpty(recipientResponse.ReturnDataAsJSON) Then
            jaTenantInfo = JArray.Parse(recipientResponse.ReturnDataAsJSON)
        Else
            Return toResult(dt, UdfHelper.UdfColMap)
        End If

        Dim jaProperty As JArray
        ' GetProperties sets ReturnDataAsJSON to empty when it got no list back, which lands
        ' here.
        If Not String.IsNullOrEmpty(propertyResponse.ReturnDataAsJSON) Then
            jaProperty = JArray.Parse(propertyResponse.ReturnDataAsJSON)
        Else
            Return toResult(dt, UdfHelper.UdfColMap)
        End If

        ' UDF values are parsed only when their definitions also came back. Without
        ' definitions the values could not be mapped to columns.
        If Not String.IsNullOrEmpty(contactUdfsResponse.ReturnDataAsJSON) AndAlso TenantUdfsDt IsNot Nothing Then
            _jaTenantUdfs = JArray.Parse(contactUdfsResponse.ReturnDataAsJSON)
        End If

        ' Update dt columns with tenant UDF column map and initialize column dictionary if we have udf definitions.
        If TenantUdfsDt IsNot Nothing Then
            ' Adds the tenant UDF columns to dt. This must happen before any row is written,
            ' because ApplyUdfMap fills these columns.
            UdfHelper.MapTargetUdfs(UdfListingHelper.UdfColMapKey.TargetType.Tenant, tenantUdfs, TenantUdfsDt, dt)
        End If

        If Not String.IsNullOrEmpty(propertyUdfsResponse.ReturnDataAsJSON) AndAlso PropertyUdfsDt IsNot Nothing Then
            _jaPropertyUdfs = JArray.Parse(propertyUdfsResponse.ReturnDataAsJSON)
        End If

        ' Update dt columns with property UDF column map and initialize column dictionary if we have udf definitions.
        If PropertyUdfsDt IsNot Nothing Then
            UdfHelper.MapTargetUdfs(UdfListingHelper.UdfColMapKey.TargetType.Property, propertyUdfs, PropertyUdfsDt, dt)
        End If

        If UnitUdfsDt IsNot Nothing Then
            UdfHelper.MapTargetUdfs(UdfListingHelper.UdfColMapKey.TargetType.Unit, unitUdfs, UnitUdfsDt, dt)
        End If

        If Not String.IsNullOrEmpty(evictionUdfsResponse.ReturnDataAsJSON) AndAlso EvictionUdfsDt IsNot Nothing Then
            _jaEvictionUdfs = JArray.Parse(evictionUdfsResponse.ReturnDataAsJSON)
        End If
        If EvictionUdfsDt IsNot Nothing Then
            UdfHelper.MapTargetUdfs(UdfListingHelper.UdfColMapKey.TargetType.Eviction, evictionUdfs, EvictionUdfsDt, dt)
        End If

        ' Inner join: an eviction whose tenant has no recipient entry is dropped from the
        ' listing.
        Dim tenantLeases = From eviction In evictionResponse.ValueList
                           Join tenant In jaTenantInfo
                           On eviction.Tenant.TenantID Equals tenant.Value(Of Integer)("TenantID")
                           Select eviction, tenant

        ' The lease must match the recipient on both TenantID and PropertyID. A tenant whose
        ' latest lease is at a different property loses the eviction row.
        Dim evictionLeases = From a In tenantLeases
                             Join lease In jaLatestLeases
                             On a.tenant.Value(Of Integer)("TenantID") Equals lease.Value(Of Integer)("TenantID") And
                                a.tenant.Value(Of Integer)("PropertyID") Equals lease.Value(Of Integer)("PropertyID")
                             Select a.eviction, a.tenant, lease

        ' Filter out the null leases so we can narrow our unit query with list of unit ids 
        ' These units should not be null, but if nulls are ever introduced in the future this code will prevent application error.
        Dim leases As List(Of Units) = (From i In evictionLeases
                                        Where i.lease IsNot Nothing
                                        Select New Units() With {.UnitID = CType(i.lease("UnitID"), Integer)}).ToList()

        Dim unitUdfsTask As Task(Of PFDataResponse) = Task.Run(Function()
                                                                   ' The cast holds because unitUdfs is always a List,
                                                                   ' built either by ToList or by New List.
                                                                   Return unitsTenantInfo.GetUserDefinedValues(RestURL, APIToken, leases, DirectCast(unitUdfs, List(Of UserDefinedFields)))
                                                               End Function)

        Dim unitFilterParms As New Units.UnitFilterParms
        ' Restricts the unit fetch to units that appear in the joined leases.
        unitFilterParms.UnitIDs = leases.Select(Function(x) x.UnitID).ToList()
        ' Only return the units we need to make the join
        Dim unitsTask As Task(Of PFDataResponse) = Task.Run(Function()
                                                                If leases IsNot Nothing Then
                                                                    Return unitsTenantInfo.GetUnits(RestURL, APIToken, unitFilterParms)
                                                                Else
                                                                    Return New PFDataResponse
                                                                End If
                                                            End Function)
        Task.WaitAll(unitUdfsTask, unitsTask)
        Dim unitUdfsResponse As PFDataResponse = unitUdfsTask.Result
        Dim unitsResponse As PFDataResponse = unitsTask.Result

        Dim unitData As JArray
        If Not String.IsNullOrEmpty(unitsResponse.ReturnDataAsJSON) Then
            unitData = JArray.Parse(unitsResponse.ReturnDataAsJSON)
        Else
            Return toResult(dt, UdfHelper.UdfColMap)
        End If

        ' The property is matched through the unit's PropertyID. A missing unit or property
        ' drops the row.
        Dim tenantLeasesUnits = From tle In evictionLeases
                                Join unit In unitData
                                On tle.lease.Value(Of Integer)("UnitID") Equals unit.Value(Of Integer)("UnitID")
                                Join propertyData In jaProperty
                                On unit.Value(Of Integer)("PropertyID") Equals propertyData.Value(Of Integer)("PropertyID")
                                Select tle.eviction, tle.tenant, propertyData, tle.lease


        If Not String.IsNullOrEmpty(unitUdfsResponse.ReturnDataAsJSON) AndAlso UnitUdfsDt IsNot Nothing Then
            _jaUnitUdfs = JArray.Parse(unitUdfsResponse.ReturnDataAsJSON)
        End If

        ' The order matters: the property and lease fields must be set before the call,
        ' because PopulateCommonRecipientColumns and derived code read them through JoProperty
        ' and JoLease.
        For Each item In tenantLeasesUnits
            _joProperty = item.propertyData
            _joLease = item.lease
            PushRecipientsToDataTable(dt, item.eviction, item.tenant)

        Next

        ' dt is the working data table with dynamic property UDF columns determined from fetched target UDFs.
        Dim table As New DataView(dt) With {.Sort = "Owner, Property, Unit"}
        Return toResult(table.ToTable, UdfHelper.UdfColMap)
    End Function

    ''' <summary>
    ''' Fetches the properties with their primary owner. The JSON form is kept for the later
    ''' join and for the property columns.
    ''' </summary>
    Private Function GetProperties() As PFDataResponse(Of PropertyInfo)
        Dim rm As New RentManagerAPIHelper
        Dim ServiceURL As String
        Dim response As New PFDataResponse(Of PropertyInfo)
        Dim filterString As String = String.Empty
        ' An empty PropertyIDs list sends no filter, which returns every property the token
        ' can reach.
        If PropertyIDs.Count > 0 Then
            filterString = "PropertyID,in,(" & Properties.ConvertPropertyListToString(PropertyIDs) & ");"
        End If

        Dim fields As String = "PrimaryOwner.Name,PrimaryOwnerID,PropertyID,ShortName"
        ' The PrimaryOwner embed supplies PrimaryOwner.Name, which fills the Owner column.
        Dim embeds As String = "PrimaryOwner"
        Dim getOpts As New RentManagerAPIHelper.GetOptionsModel
        With getOpts
            .Embeds = embeds
            .Fields = fields
            ' Removes the trailing separator added above. With no filter the expression stays
            ' empty.
            .FilterExpression = filterString.TrimEnd(";"c)
        End With

        ServiceURL = "/Properties/Search"
        response = rm.PostRentManagerData(Of PropertyInfo)(RestURL, APIToken, ServiceURL, getOpts)
        If response.ValueList IsNot Nothing Then
            ' Re-serializes the typed list so GetEvictions can parse it as a JArray like the
            ' other responses.
            response.ReturnDataAsJSON = JsonConvert.SerializeObject(response.ValueList)
        Else
            response.ReturnDataAsJSON = String.Empty
        End If

        Return response
    End Function

#End Region

#Region "Evictions specific methods"

    ' Picks the address of the chosen address type, or the primary address when no type is chosen.
    Protected Function GetAddressByAddressType(joContact As JObject, joRecipient As JObject) As JToken
        If joContact Is Nothing Then joContact = joRecipient
        Dim jtAddress As JToken

        ' The chosen type is compared as text against each address's AddressTypeID. The result
        ' is Nothing when no address matches.
        If (AddressTypeID <> 0) Then

            ' Only one of the two objects is read, depending on UseContactAddress. The other
            ' argument may be Nothing.
            If (UseContactAddress) Then
                jtAddress = joContact("Addresses").FirstOrDefault(Function(x) CStr(x("AddressTypeID")) = AddressTypeID.ToString())
            Else
                jtAddress = joRecipient("Addresses").FirstOrDefault(Function(x) CStr(x("AddressTypeID")) = AddressTypeID.ToString())
            End If


        Else
            If (UseContactAddress) Then
                ' A missing IsPrimary counts as False. Only an address that is explicitly
                ' primary is picked.
                jtAddress = joContact("Addresses").FirstOrDefault(Function(x) CBool(If(x("IsPrimary"), False)))
            Else
                jtAddress = joRecipient("Addresses").FirstOrDefault(Function(x) CBool(If(x("IsPrimary"), False)))
            End If
        End If

        Return jtAddress
    End Function

    ''' <summary>
    ''' Fills every column shared by all eviction listings. UDF values are applied last, after
    ''' the base columns.
    ''' </summary>
    Protected Sub PopulateCommonRecipientColumns(ByRef row As DataRow, joRecipient As JObject, eviction As Evictions, jtAddress As JToken)
        Dim joColor As JToken = Nothing
        row("TenantID") = joRecipient("TenantID")
        row("PropertyID") = joRecipient("PropertyID")
        row("TenantID") = joRecipient("TenantID")
        ' An empty or missing statement method is shown as UseSystemDefault.
        If Not IsNothing(joRecipient("StatementMethod")) AndAlso Not String.IsNullOrEmpty(CStr(joRecipient("StatementMethod"))) Then
            row("StatementMethod") = joRecipient("StatementMethod")
        Else
            row("StatementMethod") = "UseSystemDefault"
        End If
        ' A tenant without a color comes back with Color as a JSON null.
        If TypeOf joRecipient("Color") Is JObject Then
            joColor = joRecipient("Color")
            ' A missing color or color name is shown as Default.
            If Not IsNothing(joColor("Name")) AndAlso Not String.IsNullOrEmpty(CStr(joColor("Name"))) Then
                row("Color") = joColor("Name")
            Else
                row("Color") = "Default"
            End If
        Else
            row("Color") = "Default"
        End If
        ' Without a matching address the address columns get empty strings rather than DBNull.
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

        'The underlying assumption in this data table is that properties and units between leases(A B) based off tenant are one 
        'under the other (A800 B200 not A  800 B 200) works because people 99% of time has one residence.
        'The data is being fetched by tenant and their latest lease.
        ' The join by tenant and property ID provides the possibility of both having two leases with two 
        ' different properties at the same time, but that wasn't happening so we will dump the last-fetched
        ' lease property info on the spreadsheet.
        If Not IsNothing(JoProperty) Then
            row("Property") = JoProperty("ShortName")
            row("OwnerID") = JoProperty("PrimaryOwnerID")
            row("Owner") = JoProperty("PrimaryOwner")("Name")
        Else
            row("Property") = String.Empty
            row("OwnerID") = String.Empty
            row("Owner") = String.Empty
        End If

        row("EvictionID") = eviction.EvictionID
        row("CustomerID") = eviction.CustomerID
        row("EvictionReasonID") = eviction.EvictionReasonID
        row("EvictionWorkFlowID") = eviction.EvictionWorkFlowID
        row("CurrentStageID") = eviction.CurrentStageID
        ' Nullable dates that have no value are stored as DBNull, which the DateTime columns
        ' accept.
        row("StartDate") = If(eviction.StartDate, DBNull.Value)
        row("CurrentStageStartDate") = If(eviction.CurrentStageStartDate, DBNull.Value)
        row("NoticeDate") = If(eviction.NoticeDate, DBNull.Value)
        row("DateSentToAttorney") = If(eviction.DateSentToAttorney, DBNull.Value)
        row("EvictionFiledDate") = If(eviction.EvictionFiledDate, DBNull.Value)
        row("CourtDate") = If(eviction.CourtDate, DBNull.Value)
        row("VacateDate") = If(eviction.VacateDate, DBNull.Value)
        row("WritDate") = If(eviction.WritDate, DBNull.Value)
        row("LockoutDate") = If(eviction.LockoutDate, DBNull.Value)
        row("CloseDate") = If(eviction.CloseDate, DBNull.Value)
        row("CaseNumber") = eviction.CaseNumber
        row("JudgementAmount") = eviction.JudgementAmount
        row("EvictionOutcomeID") = eviction.EvictionOutcomeID
        row("EvictionReasonName") = If(eviction.EvictionReason Is Nothing, DBNull.Value, eviction.EvictionReason.Name)
        row("EvictionReasonDescription") = If(eviction.EvictionReason Is Nothing, DBNull.Value, eviction.EvictionReason.Description)
        ' DataTable finds this column without regard to case, so it writes to
        ' EvictionWorkFlowID. With a stage present, it replaces the value set above with the
        ' stage's workflow ID; without a stage the value set above stays.
        If eviction.EvictionWorkflowStage IsNot Nothing Then row("EvictionWorkflowID") = eviction.EvictionWorkflowStage.EvictionWorkflowID
        row("EvictionWorkflowStageName") = If(eviction.EvictionWorkflowStage Is Nothing, DBNull.Value, eviction.EvictionWorkflowStage.Name)
        row("EvictionWorkflowStageLetterTemplateID") = If(eviction.EvictionWorkflowStage IsNot Nothing, eviction.EvictionWorkflowStage.LetterTemplateID, DBNull.Value)
        row("EvictionWorkflowStageLetterTemplateName") = If(eviction.EvictionWorkflowStage Is Nothing, DBNull.Value, eviction.EvictionWorkflowStage.LetterTemplateName)

        ' Lease and unit info
        If Not IsNothing(JoLease) Then
            row("UnitID") = JoLease("UnitID")
            row("Unit") = JoLease("Unit")("Name")
            ' Null lease dates leave the column at DBNull. The StartDate and EndDate keys must
            ' be present in the lease JSON.
            If JoLease("StartDate").Type <> JTokenType.Null Then
                row("LeaseStartDate") = JoLease("StartDate")
            End If
            If JoLease("EndDate").Type <> JTokenType.Null Then
                row("LeaseEndDate") = JoLease("EndDate")
            End If

            ' unit type
            If JoLease("Unit")("UnitType").Type <> JTokenType.Null Then
                row("UnitTypeName") = JoLease("Unit")("UnitType")("Name")
                row("IsOtherRentableItem") = JoLease("Unit")("UnitType")("IsOtherRentableItem")
            Else
                row("UnitTypeName") = String.Empty
                row("IsOtherRentableItem") = False
            End If
        Else
            ' A UnitID of -1 marks a row that has no lease.
            row("UnitID") = -1
            row("Unit") = String.Empty
            row("UnitTypeName") = String.Empty
            row("IsOtherRentableItem") = False
        End If

        If PropertyUdfsDt IsNot Nothing Then
            ' Gets the property UDF values from JArray to Field Dictionary for the current prop.
            UdfHelper.ApplyUdfMap(row, UdfListingHelper.UdfColMapKey.TargetType.Property, JaPropertyUdfs, PropertyUdfsDt)
        End If

        If TenantUdfsDt IsNot Nothing Then
            ' Gets the tenant UDF values from JArray to Field Dictionary for the current tenant.
            UdfHelper.ApplyUdfMap(row, UdfListingHelper.UdfColMapKey.TargetType.Tenant, JaTenantUdfs, TenantUdfsDt)
        End If

        ' Unit UDF values are applied only when their definitions were fetched, which happens
        ' only when unit UDFs were requested.
        If UnitUdfsDt IsNot Nothing Then
            UdfHelper.ApplyUdfMap(row, UdfListingHelper.UdfColMapKey.TargetType.Unit, JaUnitUdfs, UnitUdfsDt)
        End If

        If EvictionUdfsDt IsNot Nothing Then
            UdfHelper.ApplyUdfMap(row, UdfListingHelper.UdfColMapKey.TargetType.Eviction, JaEvictionUdfs, EvictionUdfsDt)
        End If
    End Sub
#End Region
End Class
