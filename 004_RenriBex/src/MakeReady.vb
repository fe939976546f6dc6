' Reads and writes make-ready records. Most reads build a REST path, call the API helper, pass the
' response to PFDataResponse.ProcessRMAPIError, and parse the JSON array only when ReturnCode is
' zero. The rows go into a typed DataTable, which is re-sorted through a DataView. Writes
' serialize the nested model classes with Json.NET and POST them, handing the PFDataResponse back
' for callers to check. The progress query skips the API and builds SQL for MySQLHelper, rolling
' up work-order counts per post. The class holds only constants, and every method creates its own
' helper and response objects.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RenriBex.PFDataResponse
Imports System.Web
Imports System.Data

''' <summary>
''' Methods for reading and updating MakeReady
''' </summary>
Public Class MakeReady
    Public Const MakeReadyItemTypeServiceIssue As String = "ServiceIssue"
    ''' <summary>
    ''' A month count of the kind GetMostRecentMakeReadyForUnit takes as LookBackMonths.
    ''' </summary>
    Public Const DefaultMakeReadyUnitLookBackMonths As Integer = 3
    Enum UnitViews
        UnitAvailability
        OpenMakeReadies
    End Enum

    ''' <summary>
    ''' Get MakeReadies for a Unit
    ''' </summary>
    Public Function GetMakeReadiesForUnit(ByVal RestURL As String, ByVal APIToken As String, ByVal UnitID As Integer) As DataTable
        ' Returns every make-ready post for one unit, ordered by StartDate; on a nonzero
        ' ReturnCode or an empty body it returns the five columns with no rows.
        Dim RMAPIHelper As New RentManagerAPIHelper
        Dim APIResp As RMAPIResponse
        Dim RMResponse As New PFDataResponse
        Dim JsonString As String
        Dim RMJarray As Newtonsoft.Json.Linq.JArray
        Dim QueryResults As New DataTable
        Dim NewQueryResultRow As DataRow

        ' UnitID is an Integer, so its ToString adds only digits and an optional minus sign to the
        ' filter.
        JsonString = "/MakeReadyPosts/Search?fields=CompletionDate,LeaseID,MakeReadyPostID,StartDate,UnitID&filterExpression=UnitID,eq," & UnitID.ToString
        APIResp = RMAPIHelper.GetRentManagerData(RestURL, APIToken, JsonString)
        ' The error handling fills RMResponse; the ReturnCode test below decides whether the body
        ' is parsed at all.
        RMResponse.ProcessRMAPIError(APIResp, False)
        QueryResults.Columns.Add("MakeReadyPostID", Type.GetType("System.Int32"))
        QueryResults.Columns.Add("UnitID", Type.GetType("System.Int32"))
        QueryResults.Columns.Add("LeaseID", Type.GetType("System.Int32"))
        QueryResults.Columns.Add("StartDate", Type.GetType("System.DateTime"))
        QueryResults.Columns.Add("CompletionDate", Type.GetType("System.DateTime"))

        ' Both conditions are required before parsing, so a failed call yields an empty but fully
        ' shaped table rather than an exception from JArray.Parse.
        If RMResponse.ReturnCode = 0 And String.IsNullOrEmpty(APIResp.ReturnData) = False Then
            RMJarray = JArray.Parse(APIResp.ReturnData)
            For Each RMJObject As JObject In RMJarray
                NewQueryResultRow = QueryResults.NewRow
                ' Each JToken is assigned straight into a typed column, so the row has to convert
                ' it to Int32 or DateTime on assignment.
                NewQueryResultRow.Item("MakeReadyPostID") = RMJObject.Item("MakeReadyPostID")
                NewQueryResultRow.Item("UnitID") = RMJObject.Item("UnitID")
                NewQueryResultRow.Item("LeaseID") = RMJObject.Item("LeaseID")
                NewQueryResultRow.Item("StartDate") = RMJObject.Item("StartDate")
                ' This reads as (Type = Null) = False, meaning the token is not a JSON null. A
                ' null CompletionDate leaves the column DBNull, which is the same state the
                ' progress query treats as open.
                If RMJObject.Item("CompletionDate").Type = JTokenType.Null = False Then
                    NewQueryResultRow.Item("CompletionDate") = RMJObject.Item("CompletionDate")
                End If
                QueryResults.Rows.Add(NewQueryResultRow)
            Next
        End If

        'Sort QueryResults by StartDate before returning
        Dim DV As DataView = New DataView(QueryResults)
        ' ToTable copies the rows in view order into a new table, so the caller gets the sorted
        ' rows and not the unsorted QueryResults.
        DV.Sort = "StartDate"
        Return DV.ToTable
    End Function

    ''' <summary>
    ''' Puts the MakeReadyActionID argument into the MakeReadyPosts path segment and posts the
    ''' template item as the body. The caller reads the outcome from the returned PFDataResponse.
    ''' </summary>
    Public Function CreateServiceIssueForMakeReady(ByVal RestURL As String, ByVal APIToken As String, ByVal MakeReadyActionID As Integer, ByVal TemplateItem As MakeReadyTemplateItem) As PFDataResponse
        Dim RMAPIHelper As New RentManagerAPIHelper
        Dim APIResp As RMAPIResponse
        Dim RMResponse As New PFDataResponse
        Dim JsonString As String
        Dim FilledTemplateItem As String

        JsonString = "/MakeReadyPosts/" & MakeReadyActionID.ToString & "/CreateItemFromTemplate"
        ' Default serializer settings write all twelve properties, so unset integers go out as 0
        ' and unset strings as null.
        FilledTemplateItem = JsonConvert.SerializeObject(TemplateItem)
        APIResp = RMAPIHelper.PostRentManagerData(RestURL, APIToken, JsonString, FilledTemplateItem, Nothing)
        RMResponse.ProcessRMAPIError(APIResp, False)
        Return RMResponse
    End Function

    ''' <summary>
    ''' Request body for CreateServiceIssueForMakeReady. Json.NET takes the JSON names from the
    ''' property names, so renaming a property changes the payload.
    ''' </summary>
    Public Class MakeReadyTemplateItem
        Property MakeReadyTemplateItemID As Integer
        Property MakeReadyTemplateID As Integer
        Property MakeReadyActionID As Integer
        Property MakeReadyItemType As String
        Property ServiceManagerIssueName As String
        Property Description As String
        Property VendorID As Integer
        Property ServiceManagerCategoryID As Integer
        Property ServiceManagerPriorityID As Integer
        Property ServiceManagerStatusID As Integer
        Property AssignedToUserID As Integer
        Property ServiceManagerIssueID As Integer
    End Class


    ''' <summary>
    ''' Returns Maintenance and non-Maintenance Make Ready Actions, and the default sort order
    ''' </summary>
    Public Function GetMakeReadyActions(ByVal RestURL As String, ByVal APIToken As String) As DataTable
        ' Returns the make-ready actions as ID, Name, Description and SortOrder, ordered by
        ' SortOrder. A failed call returns the empty four-column table.
        Dim RMAPIHelper As New RentManagerAPIHelper
        Dim APIResp As RMAPIResponse
        Dim RMResponse As New PFDataResponse
        Dim JsonString As String
        Dim RMJarray As Newtonsoft.Json.Linq.JArray
        Dim QueryResults As New DataTable
        Dim NewQueryResultRow As DataRow

        JsonString = "/MakeReadyActions/Search?fields=Description,MakeReadyActionID,Name,SortOrder"
        APIResp = RMAPIHelper.GetRentManagerData(RestURL, APIToken, JsonString)
        RMResponse.ProcessRMAPIError(APIResp, False)
        QueryResults.Columns.Add("MakeReadyActionID", Type.GetType("System.Int32"))
        QueryResults.Columns.Add("Name", Type.GetType("System.String"))
        QueryResults.Columns.Add("Description", Type.GetType("System.String"))
        QueryResults.Columns.Add("SortOrder", Type.GetType("System.Int32"))

        If RMResponse.ReturnCode = 0 And String.IsNullOrEmpty(APIResp.ReturnData) = False Then
            RMJarray = JArray.Parse(APIResp.ReturnData)
            For Each RMJObject As JObject In RMJarray
                NewQueryResultRow = QueryResults.NewRow
                NewQueryResultRow.Item("MakeReadyActionID") = RMJObject.Item("MakeReadyActionID")
                NewQueryResultRow.Item("Name") = RMJObject.Item("Name")
                NewQueryResultRow.Item("Description") = RMJObject.Item("Description")
                NewQueryResultRow.Item("SortOrder") = RMJObject.Item("SortOrder")
                QueryResults.Rows.Add(NewQueryResultRow)
            Next
        End If

        'Sort QueryResults by SortOrder before returning
        Dim DV As DataView = New DataView(QueryResults)
        ' Sorting happens client-side on the Int32 column, so 10 sorts after 9 rather than after
        ' 1.
        DV.Sort = "SortOrder"
        Return DV.ToTable
    End Function
    ''' <summary>
    ''' Retrieve the MakeReady Templates with MakeReadyTemplateID and Name, sorted by Name
    ''' </summary>
    Public Function GetMakeReadyTemplates(ByVal RestURL As String, ByVal APIToken As String) As DataTable
        ' The same fetch, parse and sort pattern, applied to templates; IsActive is fetched but
        ' not filtered on, so inactive templates are included.
        Dim RMAPIHelper As New RentManagerAPIHelper
        Dim APIResp As RMAPIResponse
        Dim RMResponse As New PFDataResponse
        Dim JsonString As String
        Dim RMJarray As Newtonsoft.Json.Linq.JArray
        Dim QueryResults As New DataTable
        Dim NewQueryResultRow As DataRow

        JsonString = "/MakeReadyTemplates/Search?fields=IsActive,MakeReadyTemplateID,Name"
        APIResp = RMAPIHelper.GetRentManagerData(RestURL, APIToken, JsonString)
        RMResponse.ProcessRMAPIError(APIResp, False)
        QueryResults.Columns.Add("MakeReadyTemplateID", Type.GetType("System.Int32"))
        QueryResults.Columns.Add("Name", Type.GetType("System.String"))
        QueryResults.Columns.Add("IsActive", Type.GetType("System.Boolean"))

        If RMResponse.ReturnCode = 0 And String.IsNullOrEmpty(APIResp.ReturnData) = False Then
            RMJarray = JArray.Parse(APIResp.ReturnData)
            For Each RMJObject As JObject In RMJarray
                NewQueryResultRow = QueryResults.NewRow
                NewQueryResultRow.Item("MakeReadyTemplateID") = RMJObject.Item("MakeReadyTemplateID")
                NewQueryResultRow.Item("Name") = RMJObject.Item("Name")
                NewQueryResultRow.Item("IsActive") = RMJObject.Item("IsActive")
                QueryResults.Rows.Add(NewQueryResultRow)
            Next
        End If

        'Sort QueryResults by Name before returning
        Dim DV As DataView = New DataView(QueryResults)
        ' Sort on the String column Name, ordinal by DataView rules rather than by template ID.
        DV.Sort = "Name"
        Return DV.ToTable
    End Function

    ''' <summary>
    ''' One element of the list CreateMakeReadies posts; each element describes one make-ready
    ''' assignment for a unit.
    ''' </summary>
    Public Class AssignMakeReadyPostModel
        Property UnitID As Integer
        Property LeaseID As Integer
        Property MakeReadyTemplateID As Integer
        Property IsHighPriority As Boolean
        Property ManagerID As Integer
        Property JobID As Integer
        Property Comments As String
        Property StartDate As Date
    End Class

    ''' <summary>
    ''' Posts the whole list as a single JSON array in one request, so the API sees the batch at
    ''' once and one response covers all elements.
    ''' </summary>
    Public Function CreateMakeReadies(RestURL As String, APIToken As String, AssignMakeReadies As List(Of AssignMakeReadyPostModel)) As PFDataResponse
        Dim RMAPIHelper As New RentManagerAPIHelper
        Dim APIResp As RMAPIResponse
        Dim RMResponse As New PFDataResponse
        Dim JsonString As String
        Dim FilledTemplateItem As String
        Dim JSONSerializeSettings As JsonSerializerSettings = New JsonSerializerSettings

        ' Unspecified writes each DateTime without a zone designator or offset, so StartDate goes
        ' out as its local clock value and is not shifted to UTC.
        JSONSerializeSettings.DateTimeZoneHandling = DateTimeZoneHandling.Unspecified
        JsonString = "/MakeReadyPosts/AssignMakeReadyProcess"
        FilledTemplateItem = JsonConvert.SerializeObject(AssignMakeReadies, JSONSerializeSettings)
        APIResp = RMAPIHelper.PostRentManagerData(RestURL, APIToken, JsonString, FilledTemplateItem, Nothing)
        RMResponse.ProcessRMAPIError(APIResp, False)
        Return RMResponse
    End Function

    ''' <summary>
    ''' Picks which action IDs the work-order counts cover: Maintenance keeps only the listed IDs,
    ''' NonMaintenance keeps every other ID, and Both applies no action filter.
    ''' </summary>
    Public Enum MakeReadyActionIDsToUse
        Maintenance
        NonMaintenance
        Both
    End Enum

    ''' <summary>
    ''' Query MakeReadies with rolled-up WO Counts for Complete and Total; Lease MoveOut Date; Optionally filter by MakeReady Action IDs, by Open/All, and by Property
    ''' </summary>
    Public Function GetMakeReadiesWithProgress(ByVal ConnectionString As String,
                                               ByVal MaintenanceMakeReadyActionIDs As String,
                                               ByVal WhichMakeReadyActionIDsToUse As MakeReadyActionIDsToUse,
                                               Optional ByVal OpenOnly As Boolean = True) As DataTable
        ' An empty list means the property filter is left out of the SQL, so this overload covers
        ' all properties.
        Dim PropertyList As New List(Of Properties)
        Return GetMakeReadiesWithProgressForPropertyProperties(ConnectionString, MaintenanceMakeReadyActionIDs, WhichMakeReadyActionIDsToUse, PropertyList, OpenOnly)
    End Function

    Public Function GetMakeReadiesWithProgress(ByVal ConnectionString As String,
                                               ByVal MaintenanceMakeReadyActionIDs As String,
                                               ByVal WhichMakeReadyActionIDsToUse As MakeReadyActionIDsToUse,
                                               ByVal PropertyList As List(Of Properties),
                                               Optional ByVal OpenOnly As Boolean = True) As DataTable
        Return GetMakeReadiesWithProgressForPropertyProperties(ConnectionString, MaintenanceMakeReadyActionIDs, WhichMakeReadyActionIDsToUse, PropertyList, OpenOnly)
    End Function
    ''' <summary>
    ''' Builds one SQL statement that returns a row per make-ready post, with unit, property, lease
    ''' and tenant details and two correlated subquery counts. The action filter is applied
    ''' identically to both counts, so CompleteWO can never exceed TotalWO.
    ''' </summary>
    Private Function GetMakeReadiesWithProgressForPropertyProperties(ByVal ConnectionString As String,
                                                      ByVal MaintenanceMakeReadyActionIDs As String,
                                                      ByVal WhichMakeReadyActionIDsToUse As MakeReadyActionIDsToUse,
                                                      ByVal PropertyList As List(Of Properties),
                                                      Optional ByVal OpenOnly As Boolean = True) As DataTable
        Dim MySQLHelper As New MySQLHelper
        Dim Query As String

        'Only whole-number IDs go into the query
        Dim SafeActionIDs As New List(Of String)
        ' If turns a Nothing argument into an empty string before Split. Entries that fail
        ' TryParse are dropped, so for example "3, 7,x" becomes "3,7".
        For Each ActionID As String In If(MaintenanceMakeReadyActionIDs, String.Empty).Split(","c)
            Dim ParsedActionID As Integer
            ' Writing back ParsedActionID.ToString instead of the raw text normalizes entries, so
            ' " 007" enters the SQL as "7".
            If Integer.TryParse(ActionID.Trim, ParsedActionID) Then SafeActionIDs.Add(ParsedActionID.ToString)
        Next
        MaintenanceMakeReadyActionIDs = String.Join(",", SafeActionIDs)

        ' FullName is built as "Lastname, Firstname". The leases and accounts joins further down
        ' are LEFT OUTER, so posts without a lease still appear, with NULL lease and tenant
        ' columns.
        Query = "SELECT E.Shortname AS PropertyShortName, E.EntityID AS PropertyID, E.Name as Property, SE.SubEntityID AS UnitID, SE.Name as Unit, A.AccountID, A.LastName, A.FirstName, CONCAT(A.Lastname, ', ', A.Firstname) AS FullName, L.LeaseID, L.MoveOutDate, P.MakeReadyPostID, P.CompletionDate, " &
                "(SELECT COUNT(*) " &
                "From makereadypostitems PI " &
                "INNER Join servicemanagerissues I ON I.ServiceManagerIssueID = PI.ServiceIssueID " &
                "INNER JOIN makereadyactions A On PI.MakeReadyActionID = A.MakeReadyActionID " &
                "WHERE PI.MakeReadyPostID = P.MakeReadyPostID "
        ' For Maintenance this adds "AND PI.MakeReadyActionID  In (3,7)", and for NonMaintenance
        ' the same clause with "not" before In.
        If WhichMakeReadyActionIDsToUse <> MakeReadyActionIDsToUse.Both Then
            Query &= "AND PI.MakeReadyActionID " & If(WhichMakeReadyActionIDsToUse = MakeReadyActionIDsToUse.NonMaintenance, "not", String.Empty) & " In (" & MaintenanceMakeReadyActionIDs & ") "
        End If
        ' The INNER JOIN to servicemanagerissues means only post items linked to a service issue
        ' are counted. CompleteWO adds the condition that the issue is closed.
        Query &= "And I.IsClosed = 1) as CompleteWO, " &
                "(SELECT COUNT(*) " &
                "From makereadypostitems PI " &
                "INNER Join servicemanagerissues I ON I.ServiceManagerIssueID = PI.ServiceIssueID " &
                "INNER JOIN makereadyactions A On PI.MakeReadyActionID = A.MakeReadyActionID " &
                "WHERE PI.MakeReadyPostID = P.MakeReadyPostID "
        ' Must mirror the earlier filter exactly; otherwise the two counts cover different item
        ' sets and the complete/total ratio loses its meaning.
        If WhichMakeReadyActionIDsToUse <> MakeReadyActionIDsToUse.Both Then
            Query &= "AND PI.MakeReadyActionID " & If(WhichMakeReadyActionIDsToUse = MakeReadyActionIDsToUse.NonMaintenance, "not", String.Empty) & " In (" & MaintenanceMakeReadyActionIDs & ") "
        End If
        ' TotalWO counts every linked item that passes the action filter, whether or not its issue
        ' is closed.
        Query &= ") as TotalWO " &
                "From makereadyposts P " &
                "INNER Join subentities SE ON P.UnitID = SE.SubEntityID " &
                "INNER Join entities E ON SE.EntityID = E.EntityID " &
                "Left OUTER JOIN leases L ON P.LeaseID = L.LeaseID " &
                "Left OUTER JOIN accounts A ON L.CustomerID = A.AccountID " &
                "WHERE 1 = 1 " &
                If(OpenOnly = True, "AND P.completiondate Is null ", String.Empty) &
                If(PropertyList.Count > 0, "AND E.EntityID in (" & Properties.ConvertPropertyListToString(PropertyList) & ") ", String.Empty) &
                "ORDER BY L.MoveOutDate, E.Shortname, SE.Name "

        Return MySQLHelper.GetDataTable(ConnectionString, Query)
    End Function


    ''' <summary>
    ''' Retrieve the MakeReady for a unit that's had MakeReady done on it since LookBackMonths ago
    ''' </summary>
    Public Function GetMostRecentMakeReadyForUnit(ByVal RestURL As String, ByVal APIToken As String, ByVal UnitID As Integer, ByVal LookBackMonths As Integer) As DataTable
        ' Always returns a one-row, one-column table. MakeReadyPostID holds the highest post ID
        ' matched within the look-back window, or DBNull when the call fails or nothing matches.
        Dim RMAPIHelper As New RentManagerAPIHelper
        Dim APIResp As RMAPIResponse
        Dim RMResponse As New PFDataResponse
        Dim JsonString As String
        Dim RMJarray As Newtonsoft.Json.Linq.JArray
        Dim QueryResults As New DataTable
        Dim NewQueryResultRow As DataRow
        Dim MinStartDate As Date

        ' Negating LookBackMonths moves the cutoff into the past, so 3 gives a cutoff three months
        ' before today.
        MinStartDate = Today.AddMonths(LookBackMonths * -1)
        ' Combines two filters with ";": the unit match, and a comparison of CompletionDate
        ' against the cutoff, written in yyyy-MM-dd. Only MakeReadyPostID is requested.
        JsonString = "/MakeReadyPosts/Search?filterExpression=UnitID,eq," & UnitID.ToString & ";CompletionDate,gen," & MinStartDate.ToString("yyyy-MM-dd") & "&fields=MakeReadyPostID"
        APIResp = RMAPIHelper.GetRentManagerData(RestURL, APIToken, JsonString)
        RMResponse.ProcessRMAPIError(APIResp, False)
        QueryResults.Columns.Add("MakeReadyPostID", Type.GetType("System.Int32"))
        ' The row is created before the call so it can be added even when nothing is found, which
        ' keeps the one-row shape callers get.
        NewQueryResultRow = QueryResults.NewRow

        If RMResponse.ReturnCode = 0 And String.IsNullOrEmpty(APIResp.ReturnData) = False Then
            RMJarray = JArray.Parse(APIResp.ReturnData)
            If RMJarray.Count > 0 Then
                ' The most recent post is taken to be the one with the largest MakeReadyPostID,
                ' not the one with the latest date.
                Dim MakeReadyPostID As Integer = RMJarray.Max(Function(MakeReadyPost) Convert.ToInt32(MakeReadyPost("MakeReadyPostID")))
                NewQueryResultRow.Item("MakeReadyPostID") = MakeReadyPostID
            End If
        End If
        QueryResults.Rows.Add(NewQueryResultRow)
        Return QueryResults
    End Function


    ''' <summary>
    ''' Get any MakeReadyPostItems for a MakeReadyPost that already have an associated ServiceIssueID
    ''' </summary>
    Public Function GetServiceIssueMakeReadyPostItemsForMakeReady(ByVal RestURL As String, ByVal APIToken As String, ByVal MakeReadyPostID As Integer) As PFDataResponse
        ' Returns the post items that carry a ServiceManagerIssueID as a table in
        ' ReturnDataAsDataTable, together with the call's status.
        Dim RMAPIHelper As New RentManagerAPIHelper
        Dim APIResp As RMAPIResponse
        Dim RMResponse As New PFDataResponse
        Dim JsonString As String
        Dim RMJarray As Newtonsoft.Json.Linq.JArray
        Dim RMJObject As Newtonsoft.Json.Linq.JObject
        Dim QueryResults As New DataTable
        Dim NewQueryResultRow As DataRow

        JsonString = "/MakeReadyPosts/" & MakeReadyPostID.ToString & "/MakeReadyPostItems"
        APIResp = RMAPIHelper.GetRentManagerData(RestURL, APIToken, JsonString)
        RMResponse.ProcessRMAPIError(APIResp, False)
        QueryResults.Columns.Add("MakeReadyPostItemID", Type.GetType("System.Int32"))
        QueryResults.Columns.Add("MakeReadyPostID", Type.GetType("System.Int32"))
        QueryResults.Columns.Add("ServiceManagerIssueID", Type.GetType("System.Int32"))
        QueryResults.Columns.Add("MakeReadyActionID", Type.GetType("System.Int32"))

        If RMResponse.ReturnCode = 0 And String.IsNullOrEmpty(APIResp.ReturnData) = False Then
            RMJarray = JArray.Parse(APIResp.ReturnData)
            ' RMJObject is declared as JObject, so each array element is cast to JObject as the
            ' loop steps through.
            For Each RMJObject In RMJarray
                ' Item returns Nothing only when the property is absent from the object, so the
                ' test keeps every item whose JSON includes ServiceManagerIssueID.
                If IsNothing(RMJObject.Item("ServiceManagerIssueID")) = False Then
                    NewQueryResultRow = QueryResults.NewRow
                    NewQueryResultRow.Item("MakeReadyPostItemID") = RMJObject.Item("MakeReadyPostItemID")
                    NewQueryResultRow.Item("MakeReadyPostID") = RMJObject.Item("MakeReadyPostID")
                    NewQueryResultRow.Item("ServiceManagerIssueID") = RMJObject.Item("ServiceManagerIssueID")
                    NewQueryResultRow.Item("MakeReadyActionID") = RMJObject.Item("MakeReadyActionID")
                    QueryResults.Rows.Add(NewQueryResultRow)
                End If
            Next
            ' Set only on the success path, so after a failure ReturnDataAsDataTable is left as
            ' PFDataResponse initializes it, and callers should check ReturnCode first.
            RMResponse.ReturnDataAsDataTable = QueryResults
        End If
        Return RMResponse
    End Function

    ''' <summary>
    ''' Body that EditMakeReady posts for one make-ready post; all five properties are serialized,
    ''' whichever are named in FieldsToSave.
    ''' </summary>
    Public Class MakeReadyPostModel
        Property MakeReadyPostID As Integer
        Property UnitID As Integer
        Property LeaseID As Integer
        Property ConcurrencyID As Integer
        Property UpdateDate As Date
    End Class

    ''' <summary>
    ''' Typed shape matching the columns GetServiceIssueMakeReadyPostItemsForMakeReady builds.
    ''' </summary>
    Public Class MakeReadyPostItemModel
        Property MakeReadyPostItemID As Integer
        Property MakeReadyPostID As Integer
        Property ServiceManagerIssueID As Integer
        Property MakeReadyActionID As Integer
    End Class

    ''' <summary>
    ''' Posts the serialized post to the MakeReadyPosts collection, with FieldsToSave added to the
    ''' URL unchanged as the fields parameter. The caller must supply that text already in the
    ''' format the API expects.
    ''' </summary>
    Public Function EditMakeReady(ByVal RestURL As String, ByVal APIToken As String, ByVal MakeReadyPost As MakeReadyPostModel, ByVal FieldsToSave As String) As PFDataResponse
        Dim RMResponse As New PFDataResponse
        Dim RMAPIHelper As New RentManagerAPIHelper
        Dim APIresp As RMAPIResponse
        Dim JSONData As String
        Dim JSONString As String
        Dim JSONSerializeSettings As JsonSerializerSettings = New JsonSerializerSettings

        ' Same setting as CreateMakeReadies, so UpdateDate is sent without a zone designator.
        JSONSerializeSettings.DateTimeZoneHandling = DateTimeZoneHandling.Unspecified
        JSONData = JsonConvert.SerializeObject(MakeReadyPost, JSONSerializeSettings)
        JSONString = "/MakeReadyPosts?fields=" & FieldsToSave
        APIresp = RMAPIHelper.PostRentManagerData(RestURL, APIToken, JSONString, JSONData, Nothing)
        RMResponse.ProcessRMAPIError(APIresp, False)
        Return RMResponse
    End Function

End Class
