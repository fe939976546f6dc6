' Builds the recipient table for letter listings by joining tenant, property and lease JSON,
' working out each tenant's open rent balance and handing each surviving row to a derived class.
' GetRecipientsForPropertiesAndBalance runs the whole flow: it fetches properties, then tenants
' through the abstract GetRecipientsForProperties, then leases, unallocated charges and UDF data
' in parallel tasks. Within a single call it joins these and, for each recipient, stores the
' matched property and lease in instance fields before calling PushRecipientsToDataTable. Derived
' classes are expected to fill rows through PopulateCommonRecipientColumns, which reads those
' fields and the loaded UDF arrays. Because of this, the fields only hold meaningful values during
' the recipient loop of a listing call.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public MustInherit Class RentManagerRecipientListing
    Private _RestURL As String
    Private _APIToken As String
    ''' <summary>
    ''' Passed unchanged to the property query and to the UdfListingHelper built in the constructor,
    ''' so both work on the same property selection.
    ''' </summary>
    Private _PropertyIDs As List(Of Properties)

    ''' <summary>
    ''' Minimum rent balance a recipient needs to stay in the listing, checked only when the caller
    ''' asks for the Rent balance filter.
    ''' </summary>
    Private _BalanceThreshold As Decimal
    Private _AddressTypeID As Integer
    Private _UseContactAddress As Boolean
    ''' <summary>
    ''' Stored for derived classes. No code in this class reads it.
    ''' </summary>
    Private _ContactEnvelopOption As Global.RenriBex.ContactEnvelopOption

    '''' <summary>
    '''' Abstract method, to be overridden by derived classes to add new columns to the output table.
    '''' </summary>
    '''' <param name="table"></param>
    Protected MustOverride Sub AddCustomColumns(ByRef table As DataTable)

    '''' <summary>
    '''' Abstract method, to be overridden by derived classes to implement the logic that retrieves the recipients to whom the letters ar to be sent.
    '''' </summary>
    '''' <param name="IncludeTenantStatuses"></param>
    '''' <returns></returns>
    Protected MustOverride Function GetRecipientsForProperties(
        IncludeTenantStatuses As IList(Of Global.RenriBex.Tenants.TenantStatus)) As PFDataResponse

    '''' <summary>
    '''' Abstract method, to be overridden by derived classes to push recipient information into the output table.
    '''' </summary>
    '''' <param name="dt"></param>
    '''' <param name="joRecipient"></param>
    '''' <param name="dcRentBalance"></param>
    Protected MustOverride Sub PushRecipientsToDataTable(ByRef dt As DataTable, joRecipient As JObject, dcRentBalance As Decimal)

    Protected Class Address
        Public Property AddressTypeID As Integer
        Public Property Street As String
        Public Property City As String
        Public Property State As String
        Public Property PostalCode As String
        Public Property IsPrimary As Boolean

    End Class

    ''' <summary>
    ''' Tenant data shape with its balance, IDs, names, statement method, status, a list of Address
    ''' entries and a Color.
    ''' </summary>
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

    Protected Class Color
        Public Property ColorID As Integer
        Public Property Name As String
    End Class


    ''' <summary>
    ''' Every argument is kept for the lifetime of the instance. The UDF helper is created here with
    ''' the same URL, token and property list, so every UDF lookup hits the same endpoint as the
    ''' main queries.
    ''' </summary>
    Sub New(RestURL As String, APIToken As String, PropertyIDs As List(Of Properties), BalanceThreshold As Decimal, AddressTypeID As Integer, UseContactAddress As Boolean, ContactEnvelopOption As Global.RenriBex.ContactEnvelopOption)
        _RestURL = RestURL
        _APIToken = APIToken
        _PropertyIDs = PropertyIDs

        ' Goes through the property setter rather than the field. Both end up storing the same
        ' value.
        Me.BalanceThreshold = BalanceThreshold

        _AddressTypeID = AddressTypeID
        _UseContactAddress = UseContactAddress
        _ContactEnvelopOption = ContactEnvelopOption

        _udfListingHelper = New UdfListingHelper(RestURL, APIToken, PropertyIDs)
    End Sub

    ' Access methods for protected member variables

    Protected ReadOnly Property RestURL() As String
        Get
            Return _RestURL
        End Get
    End Property

    Protected ReadOnly Property APIToken() As String
        Get
            Return _APIToken
        End Get
    End Property

    Protected ReadOnly Property PropertyIDs() As List(Of Properties)
        Get
            Return _PropertyIDs
        End Get
    End Property

    Protected Property BalanceThreshold() As Decimal
        Get
            Return _BalanceThreshold
        End Get
        Set(ByVal value As Decimal)
            _BalanceThreshold = value
        End Set
    End Property

    Protected ReadOnly Property AddressTypeID() As Integer
        Get
            Return _AddressTypeID
        End Get
    End Property

    Protected ReadOnly Property UseContactAddress() As Boolean
        Get
            Return _UseContactAddress
        End Get
    End Property

    Protected ReadOnly Property ContactEnvelopOption As Global.RenriBex.ContactEnvelopOption
        Get
            Return _ContactEnvelopOption
        End Get
    End Property

    ''' <summary>
    ''' Property of the recipient currently being pushed. It is assigned inside the recipient loop
    ''' of GetRecipientsForPropertiesAndBalance and stays Nothing until that loop starts.
    ''' </summary>
    Protected ReadOnly Property JoProperty As JObject
        Get
            Return _joProperty
        End Get
    End Property

    ''' <summary>
    ''' Lease matched to the recipient currently being pushed, assigned in the same loop as
    ''' JoProperty.
    ''' </summary>
    Protected ReadOnly Property JoLease As JObject
        Get
            Return _joLease
        End Get
    End Property
    Private _joProperty As JObject = Nothing
    Private _joLease As JObject = Nothing

    ''' <summary>
    ''' Tenant UDF values parsed from the helper response. They are set only when that response has
    ''' JSON and the tenant UDF definitions were loaded.
    ''' </summary>
    Protected ReadOnly Property JaTenantUdfs As JArray
        Get
            Return _jaTenantUdfs
        End Get
    End Property
    Private _jaTenantUdfs As JArray = Nothing

    ''' <summary>
    ''' Tenant UDF definitions returned by the helper task. When this stays Nothing,
    ''' PopulateCommonRecipientColumns skips tenant UDFs.
    ''' </summary>
    Protected ReadOnly Property TenantUdfsDt As IList(Of UserDefinedFields)
        Get
            Return _tenantUdfsDt
        End Get
    End Property
    Private _tenantUdfsDt As IList(Of UserDefinedFields) = Nothing

    Private _udfListingHelper As UdfListingHelper = Nothing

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
    Private _jaPropertyUdfs As JArray = Nothing

    Protected ReadOnly Property PropertyUdfsDt As IList(Of UserDefinedFields)
        Get
            Return _propertyUdfsDt
        End Get
    End Property
    Private _propertyUdfsDt As IList(Of UserDefinedFields) = Nothing

    Protected ReadOnly Property JaUnitUdfs As JArray
        Get
            Return _jaUnitUdfs
        End Get
    End Property
    Private _jaUnitUdfs As JArray = Nothing

    Protected ReadOnly Property UnitUdfsDt As IList(Of UserDefinedFields)
        Get
            Return _unitUdfsDt
        End Get
    End Property
    Private _unitUdfsDt As IList(Of UserDefinedFields) = Nothing

    '''' <summary>
    '''' Generates a DataTable with columns from the common columns for recipient listings.
    '''' </summary>
    '''' <returns></returns>
    Protected Function GenerateTable() As DataTable
        ' Column order and types here are the shared contract. PopulateCommonRecipientColumns
        ' writes to these names, and the final sort uses Owner, Property and Unit.
        Dim dt As New DataTable

        ' Columns
        dt.Columns.Add("Property", Type.GetType("System.String"))
        dt.Columns.Add("Owner", Type.GetType("System.String"))
        dt.Columns.Add("Unit", Type.GetType("System.String"))
        dt.Columns.Add("TenantID", Type.GetType("System.Int32"))
        dt.Columns.Add("LastName", Type.GetType("System.String"))
        dt.Columns.Add("FirstName", Type.GetType("System.String"))
        dt.Columns.Add("Resident", Type.GetType("System.String"))
        dt.Columns.Add("TotalBalance", Type.GetType("System.Decimal"))
        dt.Columns.Add("RentBalance", Type.GetType("System.Decimal"))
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

        ' Runs after the common columns exist, so a derived class can add columns alongside them.
        ' Reusing one of the names above would make DataTable throw a duplicate column error.
        AddCustomColumns(dt)

        'Return generic DataTable with common columns for listings
        Return dt
    End Function

    ''' <summary>
    ''' Joins the enum member names with commas and no spaces. A one-item list of Past gives "Past",
    ''' and an empty list gives an empty string.
    ''' </summary>
    Protected Function TenantStatusesToCsv(tenantStatuses As IList(Of Global.RenriBex.Tenants.TenantStatus))
        Return String.Join(",", tenantStatuses.Select(Function(x) x.ToString()))
    End Function

    '''' <summary>
    '''' Retrieves recipients for the comma seperated properties. If PropertyIDs is empty, all properties are selected
    '''' </summary>
    '''' <returns></returns>
    Public Function GetRecipientsForPropertiesAndBalance(
                                                        AsOfDate As DateTime,
                                                        BalanceFilter As Global.RenriBex.Tenants.BalanceFilterType,
                                                        IncludeUDFs As IList(Of UdfListingHelper.UdfColMapKey),
                                                        IncludeTenantStatuses As IList(Of Global.RenriBex.Tenants.TenantStatus)
                                                        ) As Tuple(Of DataTable, Dictionary(Of String, UserDefinedFields))


        ' Created first so that every early return still hands back a table with the full column
        ' set, even when it has no rows.
        Dim dt As DataTable = GenerateTable()

        ' Groups the requested UDF keys by target. Each group becomes a list of definitions
        ' carrying only the ID. For example, two Tenant keys and one Unit key give a Tenant list
        ' of two, a Unit list of one and no Property entry.
        Dim dictTargetedMap As Dictionary(Of UdfListingHelper.UdfColMapKey.TargetType, List(Of UserDefinedFields)) =
            IncludeUDFs.GroupBy(Function(x) x.Target).ToDictionary(
                Function(g) g.Key,
                Function(g) g.Select(
                                Function(x) New UserDefinedFields With {
                                    .UserDefinedFieldID = x.ID
                                }
                            ).ToList)

        ' A target with no requested UDFs gets an empty list instead of Nothing, so the helper
        ' calls below always receive a list.
        Dim ilPropertyUdfs As IList(Of UserDefinedFields) _
            = If(dictTargetedMap.ContainsKey(UdfListingHelper.UdfColMapKey.TargetType.Property),
                 dictTargetedMap(UdfListingHelper.UdfColMapKey.TargetType.Property),
                 New List(Of UserDefinedFields))

        Dim ilTenantUdfs As IList(Of UserDefinedFields) =
            If(dictTargetedMap.ContainsKey(UdfListingHelper.UdfColMapKey.TargetType.Tenant),
               dictTargetedMap(UdfListingHelper.UdfColMapKey.TargetType.Tenant),
               New List(Of UserDefinedFields))

        Dim ilUnitUdfs As IList(Of UserDefinedFields) _
             = If(dictTargetedMap.ContainsKey(UdfListingHelper.UdfColMapKey.TargetType.Unit),
                  dictTargetedMap(UdfListingHelper.UdfColMapKey.TargetType.Unit),
                  New List(Of UserDefinedFields))

        Dim prGetPropertyInfo As PFDataResponse

        ' Instantiate the Properties class to access the method for retrieving properties
        Dim ps As New Properties()

        '''' Retrieve the data as JSON
        prGetPropertyInfo = ps.GetPropertiesRentChargeTypesOwnersForProperties(RestURL, APIToken, PropertyIDs, True)

        ' Set tenant statuses to include 
        Dim tsCurIn As List(Of Global.RenriBex.Tenants.TenantStatus) _
            = (From status In IncludeTenantStatuses Where status <> Global.RenriBex.Tenants.TenantStatus.Past).ToList
        ' Past tenants are queried separately from every other status. Each group is then fetched
        ' on its own task and deserialized on its own.
        Dim tsPastIn As List(Of Global.RenriBex.Tenants.TenantStatus) _
            = (From status In IncludeTenantStatuses Where status = Global.RenriBex.Tenants.TenantStatus.Past).ToList

        ' Spawn async tasks
        Dim ilTenantRecipientsCur As List(Of Task(Of PFDataResponse))
        ilTenantRecipientsCur = New List(Of Task(Of PFDataResponse))
        ' The current task is added first and the past task last. That order is what lets the
        ' reads below use First and Last.
        If tsCurIn.Count <> 0 Then
            ilTenantRecipientsCur.Add(Task.Run(Function() GetRecipientsForProperties(tsCurIn)))
        End If
        If tsPastIn.Count <> 0 Then
            ' When only Past is requested, this is the sole task, and Last below still finds it.
            ilTenantRecipientsCur.Add(Task.Run(Function() GetRecipientsForProperties(tsPastIn)))
        End If

        ' Wait for the task to complete
        Task.WaitAll(ilTenantRecipientsCur.ToArray)

        ' Gathers the deserialized tenants of both groups. It is used only to build the
        ' de-duplicated list handed to the charge and UDF queries.
        Dim ilTenants As New List(Of Tenants)

        Dim prCur As PFDataResponse
        ' Stays Nothing when no current statuses were requested or the response was empty. The
        ' lease task below then skips the lease query.
        Dim ilTenantsCur As List(Of Tenants) = Nothing
        If tsCurIn.Count <> 0 Then
            ' With both groups requested, First is the current-status task. With only current
            ' statuses, it is the only task.
            prCur = ilTenantRecipientsCur.First.Result
            ' Check if prCur.ReturnDataAsJSON is not null or blank
            If Not String.IsNullOrEmpty(prCur.ReturnDataAsJSON) Then
                ' Deserialize the JSON string into a ilTenants list
                ilTenantsCur = JsonConvert.DeserializeObject(Of List(Of Global.RenriBex.Tenants))(prCur.ReturnDataAsJSON)
                ilTenants.AddRange(ilTenantsCur)

            End If
        Else
            ' An empty response stands in for the skipped query, so the later null-or-empty checks
            ' treat it as no tenants.
            prCur = New PFDataResponse
        End If

        Dim prPast As PFDataResponse
        Dim ilTenantsPast As List(Of Tenants) = Nothing
        If tsPastIn.Count <> 0 Then
            ' With both groups requested, Last is the past task. With only Past requested, the
            ' list holds just this one task.
            prPast = ilTenantRecipientsCur.Last.Result
            ' Check if prPast.ReturnDataAsJSON is not null or blank
            If Not String.IsNullOrEmpty(prPast.ReturnDataAsJSON) Then
                ' Deserialize the JSON string into a ilTenants list
                ilTenantsPast = JsonConvert.DeserializeObject(Of List(Of Global.RenriBex.Tenants))(prPast.ReturnDataAsJSON)
                ilTenants.AddRange(ilTenantsPast)
            End If
        Else
            prPast = New PFDataResponse
        End If

        ' Set leases without waiting
        Dim objLeases As New Leases

        ' Started without waiting so the lease lookups overlap with the charge and UDF queries.
        ' The two lease calls pass different values for their final flag.
        Dim tkLeasesCur As Task(Of PFDataResponse) = Task.Run(Function() As PFDataResponse
                                                                  If Not ilTenantsCur Is Nothing Then
                                                                      Return objLeases.GetLeasesForTenants(RestURL, APIToken, ilTenantsCur, True)
                                                                  End If
                                                                  Return New PFDataResponse
                                                              End Function)
        ' Returns an empty response when no past tenants were loaded. The merge below then adds
        ' nothing from this side.
        Dim tkLeasesPast As Task(Of PFDataResponse) = Task.Run(Function() As PFDataResponse
                                                                   If Not ilTenantsPast Is Nothing Then
                                                                       Return objLeases.GetLeasesForTenants(RestURL, APIToken, ilTenantsPast, False)
                                                                   End If
                                                                   Return New PFDataResponse
                                                               End Function)

        ' MUST set ilTenantsFiltered HERE BEFORE calling GetChargesForTenants
        Dim ilTenantsFiltered As List(Of Tenants) = ilTenants.GroupBy(Function(x) x.TenantID).Select(Function(g) g.FirstOrDefault()).ToList

        ' We will GET Uncharge Chargess AS OF the local date/time (not server date/time)
        Dim objCharge As New Charge
        ' Asks only for charges not fully allocated as of AsOfDate. The per-tenant rent balance
        ' below is built solely from these charges.
        Dim tkChargesUncharged As Task(Of PFDataResponse) = Task.Run(Function() objCharge.GetChargesForTenants(
                                                                                RestURL,
                                                                                APIToken,
                                                                                ilTenantsFiltered,
                                                                                AsOfDate,
                                                                                Charge.ChargeAllocationStatus.NotFullyAllocated))

        ' spawn the async task for pulling the tenant UDF list.
        Dim jt As New Tenants
        ' The helper returns two tasks: Item1 yields the tenant UDF definitions and Item2 the raw
        ' values response. Both are awaited below.
        Dim ilTenantUdbfsTask As (Task(Of IList(Of UserDefinedFields)), Task(Of PFDataResponse)) =
            UdfHelper.GetTenantUdfsTasks(ilTenantsFiltered, ilTenantUdfs)
        ' Spawn aysnc call to pull Property UDF info
        Dim ilPropertyUdfsTask As (Task(Of IList(Of UserDefinedFields)), Task(Of PFDataResponse)) =
            UdfHelper.GetPropertyUdfsTasks(ilPropertyUdfs)

        ' Spawn async call to pull Units UDF info
        Dim objUnits As New Units
        ' When no unit UDFs were requested, the task returns Nothing. UnitUdfsDt then stays
        ' Nothing and unit UDF mapping and filling are skipped.
        Dim tkUnitUdfList As Task(Of IList(Of UserDefinedFields)) =
            Task.Run(Function() As IList(Of UserDefinedFields)
                         If ilUnitUdfs.Count <> 0 Then
                             Return objUnits.GetUserDefinedFieldList(RestURL, APIToken)
                         End If
                         Return Nothing
                     End Function)

        ' A single wait covers all independent queries, so they run concurrently. A failure in any
        ' of them surfaces here as an AggregateException.
        Task.WaitAll(New Task() {
            tkLeasesCur,
            tkLeasesPast,
            tkChargesUncharged,
            ilTenantUdbfsTask.Item1,
            ilTenantUdbfsTask.Item2,
            ilPropertyUdfsTask.Item1,
            ilPropertyUdfsTask.Item2,
            tkUnitUdfList
        })

        Dim prLeasesCur As PFDataResponse = tkLeasesCur.Result
        Dim prLeasesPast As PFDataResponse = tkLeasesPast.Result

        Dim prChargesUncharged As PFDataResponse = tkChargesUncharged.Result

        ' The definitions are stored in instance fields because PopulateCommonRecipientColumns,
        ' called later from the derived push method, reads them.
        _tenantUdfsDt = ilTenantUdbfsTask.Item1.Result
        _propertyUdfsDt = ilPropertyUdfsTask.Item1.Result
        _unitUdfsDt = tkUnitUdfList.Result

        Dim prTenantUdfs As PFDataResponse = ilTenantUdbfsTask.Item2.Result
        Dim prPropertyUdfs As PFDataResponse = ilPropertyUdfsTask.Item2.Result

        ' Shapes the return value by re-keying the helper's UDF column map by each definition's
        ' Name. A Nothing map yields a Nothing dictionary, and two definitions with the same Name
        ' would make ToDictionary throw.
        Dim df As Func(Of DataTable, Dictionary(Of UdfListingHelper.UdfColMapKey, UserDefinedFields), Tuple(Of DataTable, Dictionary(Of String, UserDefinedFields))) =
            Function(data, map) As Tuple(Of DataTable, Dictionary(Of String, UserDefinedFields))
                Dim dict As Dictionary(Of String, UserDefinedFields) = Nothing
                If Not map Is Nothing Then
                    dict = (From udf In map Select New With {.ColumnName = udf.Value.Name, .Map = udf.Value}).ToDictionary(Function(k) k.ColumnName, Function(v) v.Map)
                End If
                Return New Tuple(Of DataTable, Dictionary(Of String, UserDefinedFields))(data, dict)
            End Function

        Dim ilTenantUnits As List(Of Units)
        Dim jtTenant As JObject

        ' Check if JSON data was returned, if not, exit
        If Not String.IsNullOrEmpty(prGetPropertyInfo.ReturnDataAsJSON) Then

            ' Parse property JSON into  JArray for better efficiency
            Dim joProperties As JArray = JArray.Parse(prGetPropertyInfo.ReturnDataAsJSON)

            ' Parse tenant JSON into JArray
            Dim joTenants As New JArray

            ' Both responses are merged into one array, so current and past tenants go through the
            ' same join.
            If Not String.IsNullOrEmpty(prCur.ReturnDataAsJSON) Or Not String.IsNullOrEmpty(prPast.ReturnDataAsJSON) Then

                If Not String.IsNullOrEmpty(prCur.ReturnDataAsJSON) Then
                    joTenants.Merge(JArray.Parse(prCur.ReturnDataAsJSON))
                End If

                If Not String.IsNullOrEmpty(prPast.ReturnDataAsJSON) Then
                    joTenants.Merge(JArray.Parse(prPast.ReturnDataAsJSON))
                End If
            Else
                ' With no tenant JSON, the call returns before any UDF columns are mapped, so the
                ' table has only the generated columns and no rows.
                Return df.Invoke(dt, UdfHelper.UdfColMap)
            End If

            ' Parse lease JSON into JArray - if we have a tenant
            Dim joLeases As New JArray

            ' The listing needs leases, because the join below drops every tenant without a
            ' matching lease. With no lease JSON, the call returns early.
            If Not String.IsNullOrEmpty(prLeasesCur.ReturnDataAsJSON) Or Not String.IsNullOrEmpty(prLeasesPast.ReturnDataAsJSON) Then

                If Not String.IsNullOrEmpty(prLeasesCur.ReturnDataAsJSON) Then
                    joLeases.Merge(JArray.Parse(prLeasesCur.ReturnDataAsJSON))
                End If

                If Not String.IsNullOrEmpty(prLeasesPast.ReturnDataAsJSON) Then
                    joLeases.Merge(JArray.Parse(prLeasesPast.ReturnDataAsJSON))
                End If
            Else
                Return df.Invoke(dt, UdfHelper.UdfColMap)
            End If

            ' Parse uncharged charges JSON into JArray for better efficiency
            Dim joCharges As JArray = Nothing
            ' When this stays Nothing, every recipient gets a rent balance of 0 in the loop below.
            If Not String.IsNullOrEmpty(prChargesUncharged.ReturnDataAsJSON) Then
                joCharges = JArray.Parse(prChargesUncharged.ReturnDataAsJSON)
            End If

            ' Parse tenant udfs data and assign class level property
            If Not String.IsNullOrEmpty(prTenantUdfs.ReturnDataAsJSON) AndAlso Not TenantUdfsDt Is Nothing Then
                _jaTenantUdfs = JArray.Parse(prTenantUdfs.ReturnDataAsJSON)
            End If

            ' Set Tenant UDF map in the DataTable 
            If Not TenantUdfsDt Is Nothing Then
                Me.UdfHelper.MapTargetUdfs(Global.RenriBex.UdfListingHelper.UdfColMapKey.TargetType.Tenant, ilTenantUdfs, TenantUdfsDt, dt)
            End If

            ' Parse property udfs data and assign class level property 
            If Not String.IsNullOrEmpty(prPropertyUdfs.ReturnDataAsJSON) AndAlso Not PropertyUdfsDt Is Nothing Then
                _jaPropertyUdfs = JArray.Parse(prPropertyUdfs.ReturnDataAsJSON)
            End If

            ' Set Property UDFs map in the Datatable
            If Not PropertyUdfsDt Is Nothing Then
                Me.UdfHelper.MapTargetUdfs(Global.RenriBex.UdfListingHelper.UdfColMapKey.TargetType.Property, ilPropertyUdfs, PropertyUdfsDt, dt)
            End If

            ' Set Unit UDFs map in the Datatable
            If Not UnitUdfsDt Is Nothing Then
                Me.UdfHelper.MapTargetUdfs(Global.RenriBex.UdfListingHelper.UdfColMapKey.TargetType.Unit, ilUnitUdfs, UnitUdfsDt, dt)
            End If

            ' === JOIN HERE ===
            Dim tenantLeasePropertyCombined =
                From tn In joTenants
                Join pr In joProperties
                On tn.Value(Of Integer)("PropertyID") Equals pr.Value(Of Integer)("PropertyID")
                Join ls In joLeases
                On tn.Value(Of Integer)("TenantID") Equals ls.Value(Of Integer)("TenantID") And
                   tn.Value(Of Integer)("PropertyID") Equals ls.Value(Of Integer)("PropertyID")

            ' Every joined lease contributes its UnitID, duplicates included. The list tells the
            ' unit UDF value query which units to read.
            ilTenantUnits = (From item In tenantLeasePropertyCombined
                             Where Not item.ls Is Nothing
                             Select New Units With {
                                 .UnitID = item.ls("UnitID")
                             }).ToList

            ' Runs the unit UDF value query and blocks on its result. It happens after the join
            ' because the unit IDs come from the joined leases.
            Dim tkUnitUdfValues As PFDataResponse = Task.Run(Function() objUnits.GetUserDefinedValues(RestURL, APIToken, ilTenantUnits, CType(ilUnitUdfs, List(Of UserDefinedFields)))).Result

            ' Parse unit udfs data and assign class level property
            If Not String.IsNullOrEmpty(tkUnitUdfValues.ReturnDataAsJSON) AndAlso Not Me.UnitUdfsDt Is Nothing Then
                _jaUnitUdfs = JArray.Parse(tkUnitUdfValues.ReturnDataAsJSON)
            End If

            ' The join query is deferred, so it is evaluated again here. It therefore yields the
            ' same combinations the unit list was built from.
            For Each Recipient In tenantLeasePropertyCombined
                jtTenant = Recipient.tn
                ' These fields must be set before the push call, because
                ' PopulateCommonRecipientColumns reads them through JoProperty and JoLease for
                ' this recipient.
                Me._joProperty = Recipient.pr
                Me._joLease = Recipient.ls

                ' Grab the ChargeType info from the IxbeTix property so we dont have to do a subquery in the charge query
                Dim jaRentChargeTypes As JArray = _joProperty("RentChargeTypeItems")

                Dim dcBalance As Decimal
                ' Both sides are evaluated. A missing list of rent charge types on the property,
                ' or no charge data at all, gives a balance of 0.
                If Not IsNothing(jaRentChargeTypes) And Not IsNothing(joCharges) Then
                    ' Sums Amount minus AmountAllocated over charges whose ChargeTypeID is one of
                    ' the property's rent charge types and whose AccountID equals the tenant's ID,
                    ' compared as strings. For example, rent charges of 500 with 200 allocated and
                    ' 100 with 0 allocated give 400.
                    Dim decCharges = (From rc In jaRentChargeTypes
                                      Join ch In joCharges
                                      On rc("ChargeTypeID") Equals ch("ChargeTypeID")
                                      Where (CStr(ch("AccountID")) = jtTenant("TenantID").ToString)).Sum(
                                          Function(chg) Convert.ToDecimal(chg.ch("Amount")) - Convert.ToDecimal(chg.ch("AmountAllocated")))

                    dcBalance = decCharges
                Else
                    dcBalance = 0D
                End If

                ' The threshold is inclusive. With a threshold of 50, a balance of 49.99 is
                ' skipped while 50 is kept. Under any other filter value every recipient is
                ' pushed.
                If BalanceFilter = Tenants.BalanceFilterType.Rent And dcBalance < BalanceThreshold Then
                    Continue For
                End If

                PushRecipientsToDataTable(dt, jtTenant, dcBalance)

            Next
        Else
            Return df.Invoke(dt, UdfHelper.UdfColMap)
        End If

        ' DataView.ToTable returns a new sorted copy of the table, so rows come back ordered by
        ' owner, then property, then unit.
        Return df.Invoke((New DataView(dt) With {.Sort = "Owner, Property, Unit"}).ToTable(), UdfHelper.UdfColMap)

    End Function

    ''' <summary>
    ''' Returns the first matching address token, or Nothing when none matches. A missing contact
    ''' falls back to the recipient, so UseContactAddress then reads the recipient's own addresses.
    ''' </summary>
    Protected Function GetAddressByAddressType(joContact As JObject, joRecipient As JObject) As JToken
        If joContact Is Nothing Then joContact = joRecipient
        ' A nonzero address type ID is treated as true and selects by type. Zero falls through to
        ' the primary address.
        If Me.AddressTypeID Then
            If Me.UseContactAddress Then
                ' The type IDs are compared as strings, so a JSON number 2 matches an
                ' AddressTypeID of 2.
                Return joContact("Addresses").FirstOrDefault(Function(x) CStr(x("AddressTypeID")) = Me.AddressTypeID.ToString())
            Else
                Return joRecipient("Addresses").FirstOrDefault(Function(x) CStr(x("AddressTypeID")) = Me.AddressTypeID.ToString())
            End If
        Else
            If Me.UseContactAddress Then
                ' An address with no IsPrimary value counts as not primary, so only addresses
                ' explicitly marked true are chosen.
                Return joContact("Addresses").FirstOrDefault(Function(x) CBool(If(x("IsPrimary"), CType(False, JToken))))
            Else
                Return joRecipient("Addresses").FirstOrDefault(Function(x) CBool(If(x("IsPrimary"), CType(False, JToken))))
            End If
        End If
    End Function

    '''' <summary>
    '''' Populates the common columns defined in the DataTable by GenerateTable();
    ''''     Street, City, State, ZIP, Property, UnitID, Unit, 
    ''''     UnitTypeName, IsOtherRentableItem, RentBalance, 
    ''''     TotalBalance
    '''' </summary>
    '''' <param name="row"></param>
    '''' <param name="joRecipient"></param>
    '''' <param name="dcRentBalance"></param>
    '''' <param name="jtAddress"></param>
    Protected Sub PopulateCommonRecipientColumns(
                                                    ByRef row As DataRow,
                                                    joRecipient As JObject,
                                                    dcRentBalance As Decimal,
                                                    jtAddress As JToken)

        ' Holds the recipient's Color object only once it is known to be a JSON object.
        Dim jtColor As JToken = Nothing

        row("TenantID") = joRecipient("TenantID")
        ' TotalBalance comes straight from the tenant JSON, while RentBalance below is the
        ' unallocated rent sum the caller worked out.
        row("TotalBalance") = joRecipient("Balance")

        row("PropertyID") = joRecipient("PropertyID")
        row("TenantID") = joRecipient("TenantID")

        row("RentBalance") = dcRentBalance

        ' A missing StatementMethod, a JSON null or an empty string all become "UseSystemDefault",
        ' because a null token converts to a Nothing string.
        If Not IsNothing(joRecipient("StatementMethod")) AndAlso Not String.IsNullOrEmpty(joRecipient("StatementMethod")) Then
            row("StatementMethod") = joRecipient("StatementMethod")
        Else
            row("StatementMethod") = "UseSystemDefault"

        End If

        ' A missing or empty status becomes an empty string, so the column is never left as
        ' DBNull.
        If Not IsNothing(joRecipient("Status")) AndAlso Not String.IsNullOrEmpty(joRecipient("Status")) Then
            row("Status") = joRecipient("Status")
        Else
            row("Status") = ""
        End If

        ' Both a missing Color and an empty color Name become "Default".
        ' A tenant without a color comes back with Color as a JSON null.
        If TypeOf joRecipient("Color") Is JObject Then
            jtColor = joRecipient("Color")
            If Not IsNothing(jtColor("Name")) AndAlso Not String.IsNullOrEmpty(jtColor("Name")) Then
                row("Color") = jtColor("Name")
            Else
                row("Color") = "Default"
            End If
        Else
            row("Color") = "Default"
        End If

        ' A Nothing address, for example when GetAddressByAddressType found no match, leaves all
        ' four address columns as empty strings.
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

        ' Reads the property set for the current recipient in the listing loop. The owner name
        ' comes from the nested PrimaryOwner object.
        If Not IsNothing(JoProperty) Then
            row("Property") = JoProperty("ShortName")
            row("OwnerID") = JoProperty("PrimaryOwnerID")
            row("Owner") = JoProperty("PrimaryOwner")("Name")
        Else
            row("Property") = String.Empty
            row("OwnerID") = String.Empty
            row("Owner") = String.Empty
        End If
            ' A recipient without a lease gets UnitID -1 as its marker for no unit.
            If Not IsNothing(JoLease) Then
                row("UnitID") = JoLease("UnitID")
                row("Unit") = JoLease("Unit")("Name")

                ' A null start or end date leaves that cell as DBNull instead of writing a value.
                If JoLease("StartDate").Type <> JTokenType.Null Then
                    row("LeaseStartDate") = JoLease("StartDate")
                End If

                If JoLease("EndDate").Type <> JTokenType.Null Then
                    row("LeaseEndDate") = JoLease("EndDate")
                End If

                ' When the unit has no unit type, the row gets an empty type name and is treated
                ' as not an other rentable item.
                If JoLease("Unit")("UnitType").Type <> JTokenType.Null Then

                    row("UnitTypeName") = JoLease("Unit")("UnitType")("Name")
                    row("IsOtherRentableItem") = JoLease("Unit")("UnitType")("IsOtherRentableItem")
                Else
                    row("UnitTypeName") = String.Empty
                    row("IsOtherRentableItem") = False
                End If

            Else
                row("UnitID") = -1
                row("Unit") = String.Empty
                row("UnitTypeName") = String.Empty
                row("IsOtherRentableItem") = False
            End If

        ' Each UDF group is applied only when its definitions were loaded during the listing call.
        ' Groups that were not requested therefore leave their columns untouched.
        If Not Me.PropertyUdfsDt Is Nothing Then
            Me.UdfHelper.ApplyUdfMap(row, Global.RenriBex.UdfListingHelper.UdfColMapKey.TargetType.Property, JaPropertyUdfs, PropertyUdfsDt)
        End If

        ' Populate UDF columns if exist in classes, since we are spawned async retrieval tasks for property info from TenantID
        If Not Me.TenantUdfsDt Is Nothing Then
            Me.UdfHelper.ApplyUdfMap(row, Global.RenriBex.UdfListingHelper.UdfColMapKey.TargetType.Tenant, JaTenantUdfs, TenantUdfsDt)
        End If

        If Not Me.UnitUdfsDt Is Nothing Then
            Me.UdfHelper.ApplyUdfMap(row, Global.RenriBex.UdfListingHelper.UdfColMapKey.TargetType.Unit, JaUnitUdfs, UnitUdfsDt)
        End If

    End Sub
End Class
