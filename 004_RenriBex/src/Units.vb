' Reads unit records from a REST API and a SQL database into DataTables or typed responses, and
' posts unit history notes and unit edits back to the API. The three public GetUnitAvailability
' overloads all feed one private method. That method runs an availability report and hands each
' result grid to PopulateUnitAvailabilityDataRow, which makes a make-ready lookup and a work-order
' count query for every unit. GetUnits turns a UnitFilterParms instance into filter, field and
' embed strings for a search post. Most API calls follow the same order: build a URL, call the
' helper, pass the response through ProcessRMAPIError, then parse ReturnData only when ReturnCode
' is 0.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class Units


#Region "Properties"

    ''' <summary>
    ''' EditUnit serializes the current instance, so these public properties make up the body it
    ''' posts.
    ''' </summary>
    Public Property UnitID As Integer
    Public Property PropertyID As Integer
    Public Property Name As String

#End Region


#Region "History To Units"
    ''' <summary>
    ''' Posts one note to the unit whose ID is History.ParentID. The returned PFDR carries only the
    ''' error state recorded by ProcessRMAPIError; no response data is copied into it.
    ''' </summary>
    Public Function AddUnitHistoryNote(RestURL As String, APIToken As String, History As History) As PFDataResponse

        Dim PFDR As New PFDataResponse
        Dim RMAPI As New RentManagerAPIHelper
        Dim RMAPIR As RMAPIResponse
        ' Unspecified zone handling means no UTC or local offset is applied to History's dates
        ' when they are written.
        Dim settings As New JsonSerializerSettings() With {
         .DateTimeZoneHandling = DateTimeZoneHandling.Unspecified
         }
        Dim JSONData As String = JsonConvert.SerializeObject(History, settings)
        ' ParentID must already hold the unit ID; for example, ParentID 42 gives
        ' "/Units/42/HistoryNotes".
        Dim RMAPIURL As String = "/Units/" & History.ParentID.ToString & "/HistoryNotes"

        RMAPIR = RMAPI.PostRentManagerData(RestURL, APIToken, RMAPIURL, JSONData, Nothing)
        PFDR.ProcessRMAPIError(RMAPIR, False)

        Return PFDR

    End Function
#End Region

#Region "Unit Availability"
    ''' <summary>
    ''' Limits the report to a property group by passing an empty property list.
    ''' </summary>
    Public Function GetUnitAvailability(RestURL As String, APIToken As String, ConnectionString As String, MaintenanceMakeReadyActionIDs As String, WhichMakeReadyActionIDsToUse As MakeReady.MakeReadyActionIDsToUse, PropertyGroupID As Integer) As PFDataResponse
        Return GetUnitAvailabilityForPropertyGroupOrProperties(RestURL, APIToken, ConnectionString, MaintenanceMakeReadyActionIDs, WhichMakeReadyActionIDsToUse, PropertyGroupID, New List(Of RenriBex.Properties)())
    End Function

    ''' <summary>
    ''' Passes -1 as the group so that the property list decides the report filter.
    ''' </summary>
    Public Function GetUnitAvailability(RestURL As String, APIToken As String, ConnectionString As String, MaintenanceMakeReadyActionIDs As String, WhichMakeReadyActionIDsToUse As MakeReady.MakeReadyActionIDsToUse, PropertyList As List(Of Properties)) As PFDataResponse
        Return GetUnitAvailabilityForPropertyGroupOrProperties(RestURL, APIToken, ConnectionString, MaintenanceMakeReadyActionIDs, WhichMakeReadyActionIDsToUse, -1, PropertyList)
    End Function

    ''' <summary>
    ''' Passes -1 and an empty list, so the report URL carries no parameters and is not filtered by
    ''' group or property.
    ''' </summary>
    Public Function GetUnitAvailability(RestURL As String, APIToken As String, ConnectionString As String, MaintenanceMakeReadyActionIDs As String, WhichMakeReadyActionIDsToUse As MakeReady.MakeReadyActionIDsToUse) As PFDataResponse
        Return GetUnitAvailabilityForPropertyGroupOrProperties(RestURL, APIToken, ConnectionString, MaintenanceMakeReadyActionIDs, WhichMakeReadyActionIDsToUse, -1, New List(Of Properties)())
    End Function

    ''' <summary>
    ''' Builds the report URL, runs it, and maps its fixed grids into one DataTable. The returned
    ''' PFDR always carries that table, even when the call fails; in that case the table has its
    ''' columns but no rows.
    ''' </summary>
    Private Function GetUnitAvailabilityForPropertyGroupOrProperties(RestURL As String, APIToken As String, ConnectionString As String, MaintenanceMakeReadyActionIDs As String, WhichMakeReadyActionIDsToUse As MakeReady.MakeReadyActionIDsToUse, PropertyGroupID As Integer, PropertyList As List(Of Properties)) As PFDataResponse


        Dim RMAPI As New RentManagerAPIHelper
        Dim StoredProcedureName As String
        Dim RMAPIR As RMAPIResponse
        Dim PFDR As New PFDataResponse
        Dim dt As New DataTable

        '*******************************************
        'RMAPI allows us to use report definition 10 (Unit Availability) Which runs much faster then the actual report runs
        '*******************************************
        StoredProcedureName = "/Reports/10/RunReport"
        ' -1 is the sentinel for "no group", and a group wins when both are given. For example,
        ' group 7 gives "/Reports/10/RunReport?parameters=GroupID,7".
        If PropertyGroupID <> -1 Then 'Property Group ID and Property List can not both be supplied -1 = use Property List
            StoredProcedureName = StoredProcedureName & "?parameters=GroupID," & PropertyGroupID
        ElseIf PropertyList.Count > 0 Then
            ' The list is wrapped in parentheses. Its inner format comes from
            ' ConvertPropertyListToString.
            StoredProcedureName = StoredProcedureName & "?parameters=PropertyIDs,(" & RenriBex.Properties.ConvertPropertyListToString(PropertyList) & ")"
        End If

        'now request report data based on property group id
        RMAPIR = RMAPI.GetRentManagerData(RestURL, APIToken, StoredProcedureName)
        ' A non-zero ReturnCode after this call skips all parsing below.
        PFDR.ProcessRMAPIError(RMAPIR, False)

        ' Every grid shares this schema. Columns a grid row does not fill stay DBNull, and
        ' Progress is never written here.
        dt.Columns.Add("Group", Type.GetType("System.String"))
        dt.Columns.Add("SortGroup", Type.GetType("System.Int32"))
        dt.Columns.Add("CompleteWO", Type.GetType("System.Int32"))
        dt.Columns.Add("TotalWO", Type.GetType("System.Int32"))
        dt.Columns.Add("CompletePercent", Type.GetType("System.Decimal"))
        dt.Columns.Add("Progress", Type.GetType("System.String"))
        dt.Columns.Add("PropertyID", Type.GetType("System.Int32"))
        dt.Columns.Add("UnitID", Type.GetType("System.Int32"))
        dt.Columns.Add("PropertyShortName", Type.GetType("System.String"))
        dt.Columns.Add("Unit", Type.GetType("System.String"))
        dt.Columns.Add("ExpectedMoveOutDate", Type.GetType("System.DateTime"))
        dt.Columns.Add("MoveOutDate", Type.GetType("System.DateTime"))
        dt.Columns.Add("MoveInDate", Type.GetType("System.DateTime"))
        dt.Columns.Add("AvailableDate", Type.GetType("System.DateTime"))


        Dim UnitJA As Newtonsoft.Json.Linq.JArray
        ' Each named grid key must exist in the report JSON; a missing key yields Nothing, and
        ' calling ToString on it throws.
        If PFDR.ReturnCode = 0 And Not String.IsNullOrEmpty(RMAPIR.ReturnData) Then
            '*******************************************************
            'process response from report 10 on RMAPI
            '*******************************************************
            Dim JOJSONData As Newtonsoft.Json.Linq.JObject = JObject.Parse(RMAPIR.ReturnData)

            'Pre-Leased Vacant
            UnitJA = Newtonsoft.Json.Linq.JArray.Parse(JOJSONData("Grid5").ToString)
            ' Grids are appended in a fixed order, so rows in dt come out grouped as SortGroup 1,
            ' 1, 2, 2, 3, 4.
            PopulateUnitAvailabilityDataRow(ConnectionString, RestURL, APIToken, dt, UnitJA, True, True, 1, MaintenanceMakeReadyActionIDs, WhichMakeReadyActionIDsToUse)

            'Pre-Leased Occupied
            UnitJA = Newtonsoft.Json.Linq.JArray.Parse(JOJSONData("Grid7").ToString)
            PopulateUnitAvailabilityDataRow(ConnectionString, RestURL, APIToken, dt, UnitJA, True, True, 1, MaintenanceMakeReadyActionIDs, WhichMakeReadyActionIDsToUse)

            ' Covers Grid1 and Grid2, which both go into SortGroup 2.
            For i As Integer = 1 To 2
                'Not Pre-Leased Vacant & Available In 30, 60, & 90
                UnitJA = Newtonsoft.Json.Linq.JArray.Parse(JOJSONData("Grid" & i.ToString).ToString)
                PopulateUnitAvailabilityDataRow(ConnectionString, RestURL, APIToken, dt, UnitJA, True, False, 2, MaintenanceMakeReadyActionIDs, WhichMakeReadyActionIDsToUse)
            Next

            'Not Pre-Leased Occupied & Available In 30 or 60 days
            UnitJA = Newtonsoft.Json.Linq.JArray.Parse(JOJSONData("Grid4").ToString)
            ' Vacant=False, PreLeased=True gives the label "Occupied & Pre-Leased". SortGroup 3
            ' also receives move-in dates.
            PopulateUnitAvailabilityDataRow(ConnectionString, RestURL, APIToken, dt, UnitJA, False, True, 3, MaintenanceMakeReadyActionIDs, WhichMakeReadyActionIDsToUse)

            'Notice Recieved & Not Pre-Leased & Available In 30 or 60 days
            UnitJA = Newtonsoft.Json.Linq.JArray.Parse(JOJSONData("Grid3").ToString)
            ' SortGroup 4 rows are labelled "Occupied & Not Pre-Leased" and get no move-in date.
            PopulateUnitAvailabilityDataRow(ConnectionString, RestURL, APIToken, dt, UnitJA, False, False, 4, MaintenanceMakeReadyActionIDs, WhichMakeReadyActionIDsToUse)

        End If

        ' Assigned whether or not the report succeeded, so callers should check ReturnCode before
        ' trusting an empty table.
        PFDR.ReturnDataAsDataTable = dt

        Return PFDR

    End Function

    ''' <summary>
    ''' Appends one row per token in Units to dt and returns the running count; callers here ignore
    ''' that count. Each token costs one make-ready API call, plus one SQL query when a make-ready
    ''' post exists, so run time grows linearly with the unit count.
    ''' </summary>
    Private Function PopulateUnitAvailabilityDataRow(ConnectionString As String, RestURL As String, APIToken As String, ByRef dt As DataTable, Units As JArray, Vacant As Boolean, PreLeased As Boolean, SortGroup As Integer, MaintenanceMakeReadyActionIDs As String, WhichMakeReadyActionIDsToUse As MakeReady.MakeReadyActionIDsToUse)
        Dim DataRow As DataRow
        Dim tempRowCount As Integer
        Dim MaintenanceServiceIssue As DataTable
        Dim MakeReadyUnit As DataTable
        Dim ServiceManager As New RenriBex.ServiceManager
        Dim MakeReady As New RenriBex.MakeReady

        For Each jTok As Newtonsoft.Json.Linq.JToken In Units
            DataRow = dt.NewRow
            DataRow("SortGroup") = SortGroup
            ' The label comes only from the two flags. For example, Vacant=True with
            ' PreLeased=False gives "Vacant & Not Pre-Leased".
            DataRow("Group") = If(Vacant = True, "Vacant", "Occupied") & " & " & If(PreLeased = True, "", "Not ") & "Pre-Leased"
            DataRow("PropertyID") = jTok("entityid")
            DataRow("UnitID") = jTok("subentityid")
            DataRow("PropertyShortName") = jTok("shortname")
            DataRow("Unit") = jTok("unitname")
            ' IsNothing is true only when the key is absent from the token. A key present with a
            ' JSON null value takes the Else branch.
            If IsNothing(jTok("ExpectedMoveOutDate")) Then
                DataRow("ExpectedMoveOutDate") = DBNull.Value
            Else
                DataRow("ExpectedMoveOutDate") = jTok("ExpectedMoveOutDate")
            End If
            If IsNothing(jTok("moveoutdate")) Then
                DataRow("MoveOutDate") = DBNull.Value
            Else
                DataRow("MoveOutDate") = jTok("moveoutdate")
            End If
            If IsNothing(jTok("todate")) Then
                DataRow("AvailableDate") = DBNull.Value
            Else
                ' The available date is one day after the report's todate, so a unit whose todate
                ' is the 14th becomes available on the 15th.
                DataRow("AvailableDate") = DateAdd(DateInterval.Day, 1, Convert.ToDateTime(jTok("todate")))
            End If
            ' Only the pre-leased groups 1 and 3 get a move-in date, and moveindate2 is preferred
            ' over moveindate1. Rows in other groups keep DBNull here.
            If SortGroup = 1 Or SortGroup = 3 Then
                If IsNothing(jTok("moveindate2")) Then
                    If IsNothing(jTok("moveindate1")) Then
                        DataRow("MoveInDate") = DBNull.Value
                    Else
                        DataRow("MoveInDate") = jTok("moveindate1")
                    End If

                Else
                    DataRow("MoveInDate") = jTok("moveindate2")
                End If
            End If
            ' The unit ID was just copied from subentityid, so that field must be convertible to
            ' an integer.
            MakeReadyUnit = MakeReady.GetMostRecentMakeReadyForUnit(RestURL, APIToken, CInt(DataRow("UnitID")), 3) 'Maint make ready code = 3
            ' Work-order columns are filled only when exactly one make-ready row with a post ID
            ' comes back. Otherwise CompleteWO, TotalWO and CompletePercent stay DBNull.
            If MakeReadyUnit.Rows.Count = 1 And Not IsDBNull(MakeReadyUnit(0)("MakeReadyPostID")) Then
                MaintenanceServiceIssue = ServiceManager.GetMaintenanceOpenAndTotalServiceIssueCountForMakeReadyUnit(ConnectionString, MakeReadyUnit(0)("MakeReadyPostID"), MaintenanceMakeReadyActionIDs, WhichMakeReadyActionIDsToUse)
                If MaintenanceServiceIssue.Rows.Count = 1 Then
                    ' The counts are copied even when they are DBNull. The percentage below is
                    ' computed only when both counts hold values.
                    DataRow("CompleteWO") = MaintenanceServiceIssue(0)("Closed")
                    DataRow("TotalWO") = MaintenanceServiceIssue(0)("Total")
                    If Not IsDBNull(MaintenanceServiceIssue(0)("Closed")) And Not IsDBNull(MaintenanceServiceIssue(0)("Total")) Then
                        ' A zero total stores 0 instead of dividing by zero.
                        If MaintenanceServiceIssue(0)("Total") = 0 Then
                            DataRow("CompletePercent") = 0
                        Else
                            ' This is a fraction, not a 0–100 value: 3 closed out of 4 total
                            ' stores 0.75.
                            DataRow("CompletePercent") = MaintenanceServiceIssue(0)("Closed") / MaintenanceServiceIssue(0)("Total")
                        End If
                    End If
                End If
            End If
            tempRowCount += 1
            dt.Rows.Add(DataRow)
        Next
        Return tempRowCount
    End Function
#End Region


#Region "Unit Data Gets"
    ''' <summary>
    ''' Returns a DataTable of UnitID, Name and PropertyID for one property. On an API error it
    ''' returns the empty table, and the error details stay in the local PFDR.
    ''' </summary>
    Public Function GetUnitsForProperty(RestURL As String, APIToken As String, PropertyID As Integer) As DataTable

        Dim RMAPI As New RentManagerAPIHelper
        Dim PFDR As New PFDataResponse
        Dim RMAPIURL As String
        Dim RMAPIR As RMAPIResponse
        Dim dt As New DataTable

        ' For example, property 12 requests
        ' "/Units?fields=Name,PropertyID,UnitID&filters=PropertyID,eq,12".
        RMAPIURL = "/Units?fields=Name,PropertyID,UnitID&filters=PropertyID,eq," & PropertyID.ToString
        RMAPIR = RMAPI.GetRentManagerData(RestURL, APIToken, RMAPIURL)
        PFDR.ProcessRMAPIError(RMAPIR, False)

        dt.Columns.Add("UnitID", Type.GetType("System.Int32"))
        dt.Columns.Add("Name", Type.GetType("System.String"))
        dt.Columns.Add("PropertyID", Type.GetType("System.Int32"))

        If PFDR.ReturnCode = 0 And Not String.IsNullOrEmpty(RMAPIR.ReturnData) Then
            Dim UnitJA As JArray = JArray.Parse(RMAPIR.ReturnData)
            Dim UnitJO As JObject
            Dim dr As DataRow

            For Each jTok As Newtonsoft.Json.Linq.JToken In UnitJA
                ' The cast requires every array element to be a JSON object.
                UnitJO = CType(jTok, JObject)
                dr = dt.NewRow
                dr("UnitID") = UnitJO("UnitID")
                dr("Name") = UnitJO("Name")
                dr("PropertyID") = UnitJO("PropertyID")
                dt.Rows.Add(dr)
            Next

        End If

        Return dt

    End Function

    ''' <summary>
    ''' Returns one row per unit in the given properties, carrying the property short name and the
    ''' unit's first current occupant.
    ''' </summary>
    Public Function GetUnitsAndTenantsForProperties(RestURL As String, APIToken As String, PropertyIDs As List(Of Properties)) As DataTable

        Dim RMAPI As New RentManagerAPIHelper
        Dim RMAPIURL As String
        Dim RMAPIR As RMAPIResponse
        Dim PFDR As New PFDataResponse
        Dim dt As New DataTable
        Dim PropertyIDList As String = String.Empty
        Dim dr As DataRow
        Dim UnitJA As JArray
        Dim UnitJO As JObject

        ' IDs 3 and 5 build "3,5," and then "3,5" after the trailing comma is removed. An empty
        ' list leaves "" and sends the filter "PropertyID,in,()".
        For Each prop In PropertyIDs
            PropertyIDList &= prop.PropertyID.ToString & ","
        Next
        If PropertyIDList.Length > 0 Then PropertyIDList = PropertyIDList.Remove(PropertyIDList.Length - 1)
        'embed only current occupants
        'filter down to properties passed as parameters
        RMAPIURL = "/Units?filters=PropertyID,in,(" & PropertyIDList & ")&embeds=CurrentOccupants,Property&fields=CurrentOccupants.TenantID,CurrentOccupants.FirstName,CurrentOccupants.LastName,Name,PropertyID,UnitID,Property.ShortName"
        RMAPIR = RMAPI.GetRentManagerData(RestURL, APIToken, RMAPIURL)
        PFDR.ProcessRMAPIError(RMAPIR, False)

        dt.Columns.Add("PropertyID", Type.GetType("System.Int32"))
        dt.Columns.Add("ShortName", Type.GetType("System.String"))
        dt.Columns.Add("UnitID", Type.GetType("System.Int32"))
        dt.Columns.Add("Unit", Type.GetType("System.String"))
        dt.Columns.Add("TenantID", Type.GetType("System.Int32"))
        dt.Columns.Add("FirstName", Type.GetType("System.String"))
        dt.Columns.Add("LastName", Type.GetType("System.String"))
        dt.Columns.Add("FullName", Type.GetType("System.String"))

        If PFDR.ReturnCode = 0 And Not String.IsNullOrEmpty(RMAPIR.ReturnData) Then

            UnitJA = JArray.Parse(RMAPIR.ReturnData)

            For Each jTok As Newtonsoft.Json.Linq.JToken In UnitJA
                UnitJO = CType(jTok, JObject)
                dr = dt.NewRow
                dr("PropertyID") = UnitJO("PropertyID")
                dr("UnitID") = UnitJO("UnitID")
                dr("Unit") = UnitJO("Name")
                ' The Property embed must be present as an object. An empty object gives an empty
                ' ShortName.
                Dim jProperty As JObject = UnitJO("Property")
                If jProperty.HasValues Then
                    dr("ShortName") = jProperty("ShortName")
                Else
                    dr("ShortName") = String.Empty
                End If
                ' Only the first current occupant is used and any others are ignored. A unit with
                ' no occupants gets TenantID -1, which marks it in the table as unoccupied.
                Dim CurrentOccupants As JArray = CType(UnitJO("CurrentOccupants"), JArray)
                If CurrentOccupants.HasValues Then
                    Dim jOccupant As JObject = CType(CurrentOccupants(0), JObject)
                    dr("TenantID") = jOccupant("TenantID")
                    dr("FirstName") = jOccupant("FirstName")
                    dr("LastName") = jOccupant("LastName")
                    ' FullName is built from the name values already stored in this row.
                    dr("FullName") = FullNameFormatter.Default(dr("FirstName"), dr("LastName"))
                Else
                    dr("TenantID") = -1
                    dr("FirstName") = String.Empty
                    dr("LastName") = String.Empty
                    dr("FullName") = String.Empty
                End If
                dt.Rows.Add(dr)
            Next

        End If

        Return dt

    End Function

    ''' <summary>
    ''' Returns one row per lease the tenant holds, so a unit leased twice appears twice. "Order by
    ''' 4, 2" sorts by ShortName, then by unit name. With ActiveOnly, the subquery is tied to the
    ''' customer, not to each lease. So if any of the tenant's leases has no move-out date or one of
    ''' today or later, all of the tenant's units are returned; if none does, nothing is returned.
    ''' </summary>
    Public Function GetUnitsForTenant(ConnectionString As String, TenantID As Integer, Optional ActiveOnly As Boolean = True) As DataTable

        Dim MySQLHelper As New MySQLHelper
        Dim SQLCommand As String

        SQLCommand = "SELECT S.SubEntityID AS UnitID, S.Name AS Unit, E.EntityID AS PropertyID, E.ShortName, CONCAT(S.Name, ' (', E.Shortname, ')') AS PropertyUnit " & _
                     "From subentities S INNER Join entities E ON E.EntityID = S.EntityID INNER Join leases L ON L.UnitID = S.SubEntityID " & _
                     "WHERE L.CustomerID = " & TenantID.ToString & " "
        If ActiveOnly Then
            SQLCommand &= "And (Select COUNT(*) From Leases L2 Where L.CustomerID = L2.CustomerID And (L2.MoveOutDate Is NULL Or L2.MoveOutDate >= CURDATE())) > 0 "
        End If
        SQLCommand &= "Order by 4, 2 "

        Return MySQLHelper.GetDataTable(ConnectionString, SQLCommand)

    End Function

    ''' <summary>
    ''' Returns the unit and property for a single lease, with the same columns as GetUnitsForTenant
    ''' plus LeaseID.
    ''' </summary>
    Public Function GetUnitsForLease(ConnectionString As String, LeaseID As Integer) As DataTable

        Dim MySQLHelper As New MySQLHelper
        Dim SQLCommand As String

        SQLCommand = "SELECT S.SubEntityID AS UnitID, S.Name AS Unit, E.EntityID AS PropertyID, E.ShortName, CONCAT(S.Name, ' (', E.Shortname, ')') AS PropertyUnit, L.LeaseID " & _
                     "From subentities S INNER Join entities E ON E.EntityID = S.EntityID INNER Join leases L ON L.UnitID = S.SubEntityID " & _
                     "WHERE L.LeaseID = " & LeaseID.ToString & " Order by 4, 2 "

        Return MySQLHelper.GetDataTable(ConnectionString, SQLCommand)

    End Function

#End Region

#Region "Units: Get"
    ''' <summary>
    ''' Posts a search whose filter, field and embed strings are all derived from Filter. Unlike the
    ''' other API calls in this class, it returns the helper's typed response directly, with no
    ''' separate ProcessRMAPIError step.
    ''' </summary>
    Public Function GetUnits(RestURL As String, APIToken As String, Filter As RenriBex.Units.UnitFilterParms) As PFDataResponse(Of Units)

        Dim FilterExpression As String
        Dim RMAPI As New RentManagerAPIHelper
        Dim Embeds As String
        Dim Fields As String
        Dim RMAPIURL As String

        FilterExpression = String.Empty

        If Not Filter.PropertyIDs Is Nothing AndAlso Filter.PropertyIDs.Count > 0 Then
            ' Each clause ends in ";" so clauses can be chained. For example, IDs 1 and 2 give
            ' "PropertyID,in,(1,2);".
            FilterExpression = $"PropertyID,in,({String.Join(",", Filter.PropertyIDs.Select(Function(x) x.ToString).ToArray)});"
        End If
        Dim UnitIDFilter As String = String.Empty
        If Not Filter.UnitIDs Is Nothing AndAlso Filter.UnitIDs.Count > 0 Then
            UnitIDFilter = $"UnitID,in,({String.Join(",", Filter.UnitIDs.Select(Function(x) x.ToString).ToArray)});"
        End If
        Dim OtherRentableItem As String = String.Empty
        If Not IsNothing(Filter.IsOtherRentableItem) Then
            ' Boolean.ToString writes "True" or "False", so True gives
            ' "UnitType.IsOtherRentableItem,eq,True;".
            OtherRentableItem = $"UnitType.IsOtherRentableItem,eq,{Filter.IsOtherRentableItem.ToString};"
        End If
        Dim IsPropertyActiveFilter As String = String.Empty
        If Not IsNothing(Filter.IsPropertyActive) Then
            IsPropertyActiveFilter = $"Property.IsActive,eq,{Filter.IsPropertyActive.ToString};"
        End If
        Dim HasCurrentStatusFilter As String = String.Empty
        If Not IsNothing(Filter.HasCurrentStatus) Then
            ' The "hv" operator is applied to the current-status relation using the flag's "True"
            ' or "False" text.
            HasCurrentStatusFilter = $"CurrentUnitStatus,hv,{Filter.HasCurrentStatus.ToString};"
        End If
        Dim HasCurrentOccupancyStatusFilter As String = String.Empty
        If Not IsNothing(Filter.HasCurrentOccupancyStatus) Then
            HasCurrentOccupancyStatusFilter = $"CurrentOccupancyStatus,hv,{Filter.HasCurrentOccupancyStatus.ToString};"
        End If

        ' The clause order is property, rentable item, active, status, occupancy, unit IDs. For
        ' example, PropertyIDs {1,2} with IsPropertyActive=True gives
        ' "PropertyID,in,(1,2);Property.IsActive,eq,True;" before trimming. With no filters set,
        ' the expression stays empty.
        FilterExpression &= OtherRentableItem & IsPropertyActiveFilter & HasCurrentStatusFilter & HasCurrentOccupancyStatusFilter & UnitIDFilter 'can add additional filters  here

        'strip trailing semicolon
        FilterExpression = FilterExpression.TrimEnd(";")

        ' The five base fields are always requested. Each Include flag appends its nested field
        ' group with a trailing comma, which is trimmed below.
        Fields = "UnitID,Name,PropertyID,UnitTypeID,SortOrder," &
            $"{If(Filter.IncludePropertyInfo, "Property(Name,ShortName,IsActive,PropertyType),", String.Empty)}" &
            $"{If(Filter.IncludeCurrentUnitStatusInfo, "CurrentUnitStatus(UnitStatusID,UnitStatusTypeID,FromDate,ToDate),", String.Empty)}" &
            $"{If(Filter.IncludeCurrentUnitStatusTypeInfo, "CurrentUnitStatus.UnitStatusType.UnitStatusTypeID,CurrentUnitStatus.UnitStatusType.Name,CurrentUnitStatus.UnitStatusType.IsVacant,CurrentUnitStatus.UnitStatusType.IsAvailable,", String.Empty)}" &
            $"{If(Filter.IncludeUnitStatusesInfo, "UnitStatuses(UnitStatusID,UnitStatusTypeID,FromDate,ToDate),", String.Empty)}" &
            $"{If(Filter.IncludeUnitTypeInfo, "UnitType(Name,IsOtherRentableItem),", String.Empty)}" &
            $"{If(Filter.IncludeAddresses, "Addresses(AddressID,AddressTypeID,Address,Street,City,State,PostalCode,IsPrimary,ParentID,ParentType),", String.Empty)}"

        'strip trailing comma
        Fields = Fields.TrimEnd(",")

        ' Each embed mirrors an Include flag used for Fields, so every nested field group
        ' requested above has its relation embedded.
        Embeds = $"{If(Filter.IncludePropertyInfo, "Property,", String.Empty)}" &
            $"{If(Filter.IncludeCurrentUnitStatusInfo, "CurrentUnitStatus,", String.Empty)}" &
            $"{If(Filter.IncludeCurrentUnitStatusTypeInfo, "CurrentUnitStatus.UnitStatusType,", String.Empty)}" &
            $"{If(Filter.IncludeUnitStatusesInfo, "UnitStatuses,", String.Empty)}" &
            $"{If(Filter.IncludeUnitTypeInfo, "UnitType,", String.Empty)}" &
            $"{If(Filter.IncludeAddresses, "Addresses,", String.Empty)}"

        'strip trailing comma
        Embeds = Embeds.TrimEnd(",")

        RMAPIURL = "/Units/Search"
        Dim options As New RentManagerAPIHelper.GetOptionsModel()

        options.Embeds = Embeds
        options.FilterExpression = FilterExpression
        options.Fields = Fields
        ' -1 is passed for both paging values. Their effect is decided inside the helper.
        options.PageNumber = -1
        options.PageSize = -1

        Dim response As PFDataResponse(Of Units)

        response = RMAPI.PostRentManagerData(Of Units)(RestURL, APIToken, RMAPIURL, options)

        Return response

    End Function

    ''' <summary>
    ''' A Nothing nullable filter, or a Nothing or empty ID list, leaves that clause out of the
    ''' search entirely. Include flags default to False.
    ''' </summary>
    Public Class UnitFilterParms
        Public Property UnitIDs As List(Of Integer)
        Public Property PropertyIDs As List(Of Integer)
        Public Property IsOtherRentableItem As Nullable(Of Boolean)
        Public Property IsPropertyActive As Nullable(Of Boolean)
        Public Property HasCurrentStatus As Nullable(Of Boolean)
        Public Property HasCurrentOccupancyStatus As Nullable(Of Boolean)
        Public Property IncludeAddresses As Boolean
        Public Property IncludePropertyInfo As Boolean = False
        Public Property IncludeCurrentUnitStatusInfo As Boolean = False
        Public Property IncludeCurrentUnitStatusTypeInfo As Boolean = False
        Public Property IncludeUnitStatusesInfo As Boolean = False
        Public Property IncludeUnitTypeInfo
    End Class

    ''' <summary>
    ''' Posts this instance's serialized properties. FieldsToSave is appended as the fields query;
    ''' for example, "Name" gives "/Units?fields=Name".
    ''' </summary>
    Public Function EditUnit(RestURL As String, APIToken As String, FieldsToSave As String) As PFDataResponse

        Dim PFDR As New PFDataResponse
        Dim RMAPI As New RentManagerAPIHelper
        Dim RMAPIR As RMAPIResponse
        Dim JSONData As String = Newtonsoft.Json.JsonConvert.SerializeObject(Me)
        Dim RMAPIURL As String = "/Units?fields=" & FieldsToSave

        RMAPIR = RMAPI.PostRentManagerData(RestURL, APIToken, RMAPIURL, JSONData, Nothing)
        PFDR.ProcessRMAPIError(RMAPIR, False)

        Return PFDR

    End Function
#End Region

#Region "Unit User Defined Fields: Get"
    ''' <summary>
    ''' Converts the field DataTable into objects. UserDefinedFieldID must be non-null in every row,
    ''' while IsRequired, PrecisionValue and SortOrder accept DBNull as Nothing.
    ''' </summary>
    Public Function GetUserDefinedFieldList(RestURL As String, APIToken As String) As IList(Of UserDefinedFields)

        Dim UDFDT As DataTable = GetUserDefinedFields(RestURL, APIToken)
        Dim UDFDR = UDFDT.AsEnumerable()
        Dim UDFLST = (From r In UDFDR
                      Select New UserDefinedFields With {
                          .UserDefinedFieldID = r.Field(Of Integer)("UserDefinedFieldID"),
                          .Name = r.Field(Of String)("Name"),
                          .IsRequired = r.Field(Of Boolean?)("IsRequired"),
                          .FieldType = r.Field(Of String)("FieldType"),
                          .ComboList = r.Field(Of String)("ComboList"),
                          .DefaultValue = r.Field(Of String)("DefaultValue"),
                          .PrecisionValue = r.Field(Of Integer?)("PrecisionValue"),
                          .SortOrder = r.Field(Of Integer?)("SortOrder")}).ToList

        Return UDFLST

    End Function

    ''' <summary>
    ''' Passes the processed response to CreateUserDefinedFieldDatatable, which builds the returned
    ''' table from it.
    ''' </summary>
    Public Function GetUserDefinedFields(RestURL As String, APIToken As String) As DataTable

        Dim RMAPI As New RentManagerAPIHelper
        Dim PFDR As New PFDataResponse
        Dim RMAPIURL As String
        Dim RMAPIR As RMAPIResponse

        RMAPIURL = "/Units/UserDefinedFields"
        RMAPIR = RMAPI.GetRentManagerData(RestURL, APIToken, RMAPIURL)
        PFDR.ProcessRMAPIError(RMAPIR, False)

        Dim UnitUserDefinedFields As New UserDefinedFields
        Return UnitUserDefinedFields.CreateUserDefinedFieldDatatable(PFDR)

    End Function

    ''' <summary>
    ''' When either list is empty, it returns a fresh PFDR without calling the API. Both lists must
    ''' be non-null because both counts are evaluated.
    ''' </summary>
    Public Function GetUserDefinedValues(RestURL As String, APIToken As String, UnitIDs As List(Of Units), UserDefinedFieldIDs As List(Of UserDefinedFields)) As PFDataResponse

        Dim RMAPI As New RentManagerAPIHelper
        Dim RMAPIURL As String
        Dim RMAPIR As RMAPIResponse
        Dim PFDR As New PFDataResponse
        Dim dt As New DataTable

        If UnitIDs.Count <= 0 Or UserDefinedFieldIDs.Count <= 0 Then
            Return PFDR
        End If

        ' For example, units 4 and 9 give "Unit.UnitID,in,(4,9);UserDefinedFieldID,in,(...)",
        ' where the field list comes from ConvertUserDefinedFieldsListToString.
        Dim UnitList As String = "Unit.UnitID,in,(" & String.Join(",", (From Unit As Units In UnitIDs Select Unit.UnitID).ToList) & ");UserDefinedFieldID,in,(" & UserDefinedFields.ConvertUserDefinedFieldsListToString(UserDefinedFieldIDs) & ")"

        RMAPIURL = "/Units/UserDefinedValues?filters=" & UnitList
        RMAPIR = RMAPI.GetRentManagerData(RestURL, APIToken, RMAPIURL)
        PFDR.ProcessRMAPIError(RMAPIR, False)

        Return PFDR

    End Function

#End Region


End Class
