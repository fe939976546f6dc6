' Reads and writes service issues along two routes: lookup lists, edits, creations, deletions and
' history notes go to a REST API through RentManagerAPIHelper, while list and report queries are
' built as SQL text and run through MySQLHelper, plus one SQL Server lookup through
' SQLServerHelper. Several list queries share one SELECT column list and one FROM/JOIN block, to
' which each method appends its own AND filters and ORDER BY, so those two shared pieces fix the
' column positions and join set for all of them. An instance of the class also serves as a JSON
' payload, with its public properties serialized whole when an issue is created, edited or given a
' user-defined value. Each REST call made here hands its raw reply to
' PFDataResponse.ProcessRMAPIError and returns or inspects that result.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports IxbeTixUtilities
Imports System.ComponentModel.DataAnnotations
Imports System.Linq.Expressions
Imports System.Text.RegularExpressions
Imports IxbeTixRestApi

''' <summary>
''' Instances double as request bodies, so renaming, adding or removing a public property changes
''' the JSON sent by CreateServiceIssue, EditServiceIssue, EditServiceIssues and
''' UpdateUserDefinedField.
''' </summary>
Public Class ServiceManager

#Region "DB Constants"
    ''' <summary>
    ''' Column names of ServiceManagerIssues handed out by ConvertEnumDateFilterToString; they are
    ''' pasted straight into SQL after "I.", so each must match a real column name exactly.
    ''' </summary>
    Private Const DBColumnAssignedOpenDate As String = "AssignedOpenDate"
    Private Const DBColumnAssignedClosedDate As String = "AssignedClosedDate"
    Private Const DBColumnDueDate As String = "DueDate"
    Private Const DBColumnScheduledDate As String = "ScheduledDate"
    ''' <summary>
    ''' Each All/Yes/No style enum lists its All member first, so an unset variable of that type
    ''' holds All (value 0).
    ''' </summary>
    Public Enum EnumChargeAssessed
        EnumChargeAssessedAll
        EnumChargeAssessedYes
        EnumChargeAssessedNo
    End Enum
    Public Enum EnumChargeResident
        EnumChargeResidentAll
        EnumChargeResidentYes
        EnumChargeResidentNo
    End Enum
    ''' <summary>
    ''' In GetServiceIssuesForFilter, All adds no condition, Yes keeps issues whose reviewed-date
    ''' user-defined value is non-empty, and No keeps those where it is empty or has no row at all.
    ''' </summary>
    Public Enum EnumReviewed
        EnumReviewedAll
        EnumReviewedYes
        EnumReviewedNo
    End Enum
    ''' <summary>
    ''' GetServiceIssuesForFilter turns Open into I.IsClosed = 0 and Closed into I.IsClosed = 1; All
    ''' adds nothing.
    ''' </summary>
    Public Enum EnumOpenClosed
        EnumOpenClosedAll
        EnumOpenClosedOpen
        EnumOpenClosedClosed
    End Enum
    ''' <summary>
    ''' Chooses which date column the From/To bounds of GetServiceIssuesForFilter and
    ''' GetServiceIssuesForDateRange compare against, through ConvertEnumDateFilterToString.
    ''' </summary>
    Public Enum EnumDateFilter
        EnumDateFilterOpen
        EnumDateFilterClose
        EnumDateFilterDue
        EnumDateFilterScheduled
    End Enum
    Public Enum SendServiceIssueMethod
        SendServiceIssueText
        SendServiceIssueEmail
        SendServiceIssueTextAndEmail
    End Enum

#End Region

#Region "Properties"
    ''' <summary>
    ''' UserDefinedFieldID, ParentID and Value are set only by UpdateUserDefinedField, which
    ''' serializes a fresh instance carrying them as the body of a user-defined value post.
    ''' </summary>
    Public Property UserDefinedFieldID As Integer
    Public Property ParentID As Integer
    Public Property Value As String

    ''' <summary>
    ''' Issue fields sent in the JSON of CreateServiceIssue and EditServiceIssue; Date properties
    ''' left unset serialize as Date.MinValue rather than null, and unset strings serialize as null.
    ''' </summary>
    Public Property ServiceManagerIssueID As Integer
    Public Property StatusID As Integer
    Public Property DueDate As Date
    Public Property ScheduledDate As Date
    Public Property CloseDate As Date
    Public Property AssignedCloseDate As Date
    Public Property IsClosed As Boolean
    Public Property CategoryID As Integer
    Public Property AssignedToUserID As Integer
    ''' <summary>
    ''' The four list properties start empty; CreateServiceIssue names a list in its embeds query
    ''' only when that list holds at least one item.
    ''' </summary>
    Public Property UserDefinedValues As New List(Of UserDefinedFields)

    Public Property Title As String
    Public Property Description As String
    Public Property PriorityID As Integer
    Public Property ServiceManagerIssueLinkedProperties As New List(Of Properties)
    Public Property ServiceManagerIssueLinkedUnits As New List(Of Units)
    Public Property ServiceManagerIssueLinkedTenants As New List(Of Tenants)
    Public Property PayeeAccountID As Integer
#End Region

    ''' <summary>
    ''' Returns categories as a table with ServiceManagerCategoryID, Name, Description and SortOrder
    ''' columns, sorted by SortOrder; with ExcludeUnassigned True the search filter drops the
    ''' category whose ID is 1. On a nonzero ReturnCode or an empty reply the table still has its
    ''' four columns but no rows.
    ''' </summary>
    Public Function GetServiceManagerCategories(RestURL As String, APIToken As String, Optional ExcludeUnassigned As Boolean = True) As DataTable

        Dim RentManagerHelper As New RentManagerAPIHelper
        Dim RMDataResponse As New PFDataResponse
        Dim RestEndPoint As String
        Dim RMAPIResponse As RMAPIResponse
        Dim ServiceManagerCategoryDt As New DataTable

        ' fields= limits the JSON to the four properties copied below; the filterExpression uses
        ' the field,operator,value form, with "ne" meaning not equal.
        RestEndPoint = "/ServiceManagerCategories/Search?fields=Description,Name,ServiceManagerCategoryID,SortOrder" &
            If(ExcludeUnassigned, "&filterExpression=ServiceManagerCategoryID,ne,1", String.Empty)

        RMAPIResponse = RentManagerHelper.GetRentManagerData(RestURL, APIToken, RestEndPoint)
        RMDataResponse.ProcessRMAPIError(RMAPIResponse, False)

        ServiceManagerCategoryDt.Columns.Add("ServiceManagerCategoryID", Type.GetType("System.Int32"))
        ServiceManagerCategoryDt.Columns.Add("Name", Type.GetType("System.String"))
        ServiceManagerCategoryDt.Columns.Add("Description", Type.GetType("System.String"))
        ServiceManagerCategoryDt.Columns.Add("SortOrder", Type.GetType("System.Int32"))

        ' ReturnCode 0 is treated as success, and ReturnData is then parsed as a JSON array whose
        ' elements are each read as a JObject, one per category.
        If RMDataResponse.ReturnCode = 0 And Not String.IsNullOrEmpty(RMAPIResponse.ReturnData) Then
            Dim ReturnedFields As JArray = JArray.Parse(RMAPIResponse.ReturnData)
            For Each ServiceManagerCategoryJObject As JObject In ReturnedFields
                Dim dr As DataRow = ServiceManagerCategoryDt.NewRow
                dr("ServiceManagerCategoryID") = ServiceManagerCategoryJObject("ServiceManagerCategoryID")
                dr("Name") = ServiceManagerCategoryJObject("Name")
                dr("Description") = ServiceManagerCategoryJObject("Description")
                dr("SortOrder") = ServiceManagerCategoryJObject("SortOrder")
                ServiceManagerCategoryDt.Rows.Add(dr)
            Next
        End If
        ' DataView.ToTable copies the rows into a new table in the view's sort order, so callers
        ' get rows by ascending SortOrder whatever order the API returned them in.
        Dim dv As New DataView(ServiceManagerCategoryDt)
        dv.Sort = "SortOrder"
        Return dv.ToTable()
    End Function
    ''' <summary>
    ''' Same pattern as GetServiceManagerCategories, applied to priorities: optional exclusion of
    ''' priority ID 1, four typed columns, result sorted by SortOrder.
    ''' </summary>
    Public Function GetServiceManagerPriorities(RestURL As String, APIToken As String, Optional ExcludeUnassigned As Boolean = True) As DataTable

        Dim RentManagerHelper As New RentManagerAPIHelper
        Dim RMDataResponse As New PFDataResponse
        Dim RestEndPoint As String
        Dim RMAPIResponse As RMAPIResponse
        Dim ServiceManagerPriorityDt As New DataTable

        RestEndPoint = "/ServiceManagerPriorities/Search?fields=Description,Name,ServiceManagerPriorityID,SortOrder" &
            If(ExcludeUnassigned, "&filterExpression=ServiceManagerPriorityID,ne,1", String.Empty)

        RMAPIResponse = RentManagerHelper.GetRentManagerData(RestURL, APIToken, RestEndPoint)
        RMDataResponse.ProcessRMAPIError(RMAPIResponse, False)

        ServiceManagerPriorityDt.Columns.Add("ServiceManagerPriorityID", Type.GetType("System.Int32"))
        ServiceManagerPriorityDt.Columns.Add("Name", Type.GetType("System.String"))
        ServiceManagerPriorityDt.Columns.Add("Description", Type.GetType("System.String"))
        ServiceManagerPriorityDt.Columns.Add("SortOrder", Type.GetType("System.Int32"))

        If RMDataResponse.ReturnCode = 0 And Not String.IsNullOrEmpty(RMAPIResponse.ReturnData) Then
            Dim ReturnedFields As JArray = JArray.Parse(RMAPIResponse.ReturnData)
            For Each ServiceManagerPriorityJObject As JObject In ReturnedFields
                Dim dr As DataRow = ServiceManagerPriorityDt.NewRow
                dr("ServiceManagerPriorityID") = ServiceManagerPriorityJObject("ServiceManagerPriorityID")
                dr("Name") = ServiceManagerPriorityJObject("Name")
                dr("Description") = ServiceManagerPriorityJObject("Description")
                dr("SortOrder") = ServiceManagerPriorityJObject("SortOrder")
                ServiceManagerPriorityDt.Rows.Add(dr)
            Next
        End If
        Dim dv As New DataView(ServiceManagerPriorityDt)
        dv.Sort = "SortOrder"
        Return dv.ToTable()
    End Function
    ''' <summary>
    ''' Statuses have no exclusion option; the API's Name field is stored in a column called Status,
    ''' so callers read Status rather than Name from this table.
    ''' </summary>
    Public Function GetServiceManagerStatuses(RestURL As String, APIToken As String) As DataTable

        Dim RentManagerHelper As New RentManagerAPIHelper
        Dim RMDataResponse As New PFDataResponse
        Dim RestEndPoint As String
        Dim RMAPIResponse As RMAPIResponse
        Dim ServiceManagerStatusDt As New DataTable

        RestEndPoint = "/ServiceManagerStatuses/Search?fields=Description,Name,ServiceManagerStatusID,SortOrder"

        RMAPIResponse = RentManagerHelper.GetRentManagerData(RestURL, APIToken, RestEndPoint)
        RMDataResponse.ProcessRMAPIError(RMAPIResponse, False)

        ServiceManagerStatusDt.Columns.Add("ServiceManagerStatusID", Type.GetType("System.Int32"))
        ServiceManagerStatusDt.Columns.Add("Status", Type.GetType("System.String"))
        ServiceManagerStatusDt.Columns.Add("Description", Type.GetType("System.String"))
        ServiceManagerStatusDt.Columns.Add("SortOrder", Type.GetType("System.Int32"))

        If RMDataResponse.ReturnCode = 0 And Not String.IsNullOrEmpty(RMAPIResponse.ReturnData) Then
            Dim ReturnedFields As JArray = JArray.Parse(RMAPIResponse.ReturnData)
            For Each ServiceManagerStatusJObject As JObject In ReturnedFields
                Dim dr As DataRow = ServiceManagerStatusDt.NewRow
                dr("ServiceManagerStatusID") = ServiceManagerStatusJObject("ServiceManagerStatusID")
                ' The column name Status matches the Status alias produced by
                ' GetServiceIssueListSelectClause.
                dr("Status") = ServiceManagerStatusJObject("Name")
                dr("Description") = ServiceManagerStatusJObject("Description")
                dr("SortOrder") = ServiceManagerStatusJObject("SortOrder")
                ServiceManagerStatusDt.Rows.Add(dr)
            Next
        End If
        Dim dv As New DataView(ServiceManagerStatusDt)
        dv.Sort = "SortOrder"
        Return dv.ToTable()
    End Function
    ''' <summary>
    ''' Runs the shared list query narrowed to one issue ID, with the Zone column added. It returns
    ''' an empty table when no issue matches, and also when the issue has no match in one of the
    ''' inner-joined tables (status, category, assigned user, priority).
    ''' </summary>
    Public Function GetServiceIssue(ConnectionString As String, ServiceManagerIssueID As Integer, ServiceIssueUDFIDReviewedDate As Integer,
                                            ServiceIssueUDFIDType As Integer, PropertyUDFIDMaintenanceZone As Integer) As DataTable
        Dim MySQLHelper As New MySQLHelper
        Dim Sql As String
        Sql = GetServiceIssueListSelectClause(ServiceIssueUDFIDReviewedDate, ServiceIssueUDFIDType)
        ' The Zone subquery reads the given user-defined field from the issue's property
        ' (EP.EntityID), and COALESCE turns a missing value, or an issue with no property, into an
        ' empty string. It must be appended after the select clause and before the FROM clause,
        ' and it becomes column 27.
        Sql &= ", COALESCE((SELECT UDV.UDFValue From UserDefinedValues UDV Where UDV.EntityKeyID = EP.EntityID And UDV.UserDefinedFieldID = " & PropertyUDFIDMaintenanceZone.ToString() & "),'') AS Zone "
        Sql &= GetServiceIssueListFromClause()
        ' The shared FROM clause ends in WHERE 1 = 1, so every filter added after it starts with
        ' AND.
        Dim WhereClause As String = "AND I.ServiceManagerIssueID = " & ServiceManagerIssueID.ToString()
        Sql = $"{Sql}{WhereClause}"
        Dim dt As DataTable = MySQLHelper.GetDataTable(ConnectionString, Sql)
        Return dt
    End Function
    ''' <summary>
    ''' Looks up the GL account mapped to a category for one client in the
    ''' ClientServiceManagerCategory table through SQLServerHelper. It returns -1 both when there is
    ''' no mapping and when more than one row matches, so callers cannot tell those two cases apart.
    ''' </summary>
    Public Function GetGLAccountForServiceManagerCategory(ConnectionString As String, ClientID As Integer, ServiceManagerCategoryID As Integer) As Integer
        Dim SQLServerHelper As New SQLServerHelper
        Dim Sql As String
        Sql = "select GLAccountID from ClientServiceManagerCategory where ClientID = " & ClientID.ToString() & " and ServiceManagerCategoryId = " & ServiceManagerCategoryID.ToString() & " "
        Dim dt As DataTable = SQLServerHelper.GetDataTable(ConnectionString, Sql)
        If dt.Rows.Count <> 1 Then
            Return -1
        Else
            Return dt(0).Item("GLAccountID")
        End If
    End Function
    ''' <summary>
    ''' Builds the filterable issue list, where each optional argument left at its default adds no
    ''' condition. The defaults are -1 for StatusID and AssignedUserID, an empty ServiceIssueType,
    ''' All for Reviewed and OpenClosed, and Nothing (Date.MinValue) for FromDate and ToDate. Rows
    ''' come back ordered by Zone, Property, Unit, Resident.
    ''' </summary>
    Public Function GetServiceIssuesForFilter(ConnectionString As String, ServiceIssueUDFIDReviewedDate As Integer,
                ServiceIssueUDFIDType As Integer, PropertyUDFIDMaintenanceZone As Integer, TurnoverCategoryID As Integer,
                Optional StatusID As Integer = -1, Optional AssignedUserID As Integer = -1, Optional ServiceIssueType As String = "",
                Optional TurnoverInclusion As Integer = -2, Optional Reviewed As EnumReviewed = EnumReviewed.EnumReviewedAll,
                Optional OpenClosed As EnumOpenClosed = EnumOpenClosed.EnumOpenClosedAll, Optional DateFilter As EnumDateFilter = EnumDateFilter.EnumDateFilterOpen,
                Optional FromDate As Date = Nothing, Optional ToDate As Date = Nothing
                ) As DataTable
        Dim WhereClause As String = String.Empty
        Dim Sql, FromDateString, ToDateString As String
        Dim MySQLHelper As New MySQLHelper
        Dim PFDataSystem As New PFDataSystem
        Dim DBColumn As String

        Sql = GetServiceIssueListSelectClause(ServiceIssueUDFIDReviewedDate, ServiceIssueUDFIDType)
        Sql &= ", COALESCE((SELECT UDV.UDFValue From UserDefinedValues UDV Where UDV.EntityKeyID = EP.EntityID And UDV.UserDefinedFieldID = " & PropertyUDFIDMaintenanceZone.ToString() & "),'') AS Zone "
        Sql &= GetServiceIssueListFromClause()

        'Filter by Status
        If StatusID <> -1 Then
            ' Integer values are concatenated directly, and each fragment ends with a space so the
            ' next AND joins cleanly.
            WhereClause &= "And I.ServiceManagerStatusID = " & StatusID & " "
        End If

        'Filter by Assigned User
        If AssignedUserID <> -1 Then
            WhereClause &= "And I.AssignedToUserID = " & AssignedUserID & " "
        End If

        'Filter by Turnover
        If TurnoverInclusion = 0 Then
            'Include only turnover
            WhereClause &= "And I.ServiceManagerCategoryID = " & TurnoverCategoryID & " "
        ElseIf TurnoverInclusion = 1 Then
            'Exclude turnover
            WhereClause &= "And I.ServiceManagerCategoryID <> " & TurnoverCategoryID & " "
        End If

        ' The date column is resolved once and reused for both bounds. For the turnover block
        ' above, TurnoverInclusion 0 keeps only TurnoverCategoryID, 1 keeps everything except it,
        ' and any other value, including the default -2, adds no category filter.
        DBColumn = ConvertEnumDateFilterToString(DateFilter)

        Select Case OpenClosed
            Case EnumOpenClosed.EnumOpenClosedOpen
                WhereClause &= "And I.IsClosed = 0 "
            Case EnumOpenClosed.EnumOpenClosedClosed
                WhereClause &= "And I.IsClosed = 1 "
        End Select

        ' The reviewed test looks only for the presence of any text in the reviewed-date
        ' user-defined value, not for a parsed date: Yes means the COALESCEd value is non-empty,
        ' and No means it is empty or the row is absent.
        If Reviewed <> EnumReviewed.EnumReviewedAll Then
            WhereClause &= "And Coalesce((SELECT UDV.UDFValue From UserDefinedValues UDV Where UDV.EntityKeyID = I.ServiceManagerIssueID And UDV.UserDefinedFieldID = " & ServiceIssueUDFIDReviewedDate & "),'') "
            If Reviewed = EnumReviewed.EnumReviewedYes Then
                WhereClause &= " <> '' "
            Else
                WhereClause &= " = '' "
            End If
        End If

        If ServiceIssueType <> "" Then
            ' Matches the type user-defined value exactly. Backslashes and single quotes are
            ' doubled before the text goes inside the SQL string literal, so a type written as
            ' Tenant's becomes Tenant''s.
            WhereClause &= "AND Coalesce((SELECT UDV2.UDFValue From UserDefinedValues UDV2 Where UDV2.EntityKeyID = I.ServiceManagerIssueID And UDV2.UserDefinedFieldID = " & ServiceIssueUDFIDType & "),'') = '" & ServiceIssueType.Replace("\", "\\").Replace("'", "''") & "' "
        End If

        ' An unset Date equals Nothing (Date.MinValue), which is how an omitted bound is detected;
        ' as a result, that exact date cannot be passed as a real bound.
        If FromDate <> Nothing Then
            FromDateString = FromDate.ToString("yyyy-MM-dd")
            ' DATE() drops the time part of the column, and only the date part of FromDate and
            ' ToDate is used, so both bounds are inclusive whole days. With FromDate and ToDate on
            ' the same day, every issue whose chosen date falls anywhere in that day is returned.
            WhereClause &= "And Date(I." & DBColumn & ") >= '" & FromDateString & "' "
        End If

        If ToDate <> Nothing Then
            ToDateString = ToDate.ToString("yyyy-MM-dd")
            WhereClause &= "AND Date(I." & DBColumn & ") <= '" & ToDateString & "' "
        End If

        Sql &= WhereClause

        ' Zone, Property, Unit and Resident are SELECT aliases, which MySQL accepts in ORDER BY.
        Sql &= "Order By Zone, Property, Unit, Resident "

        Dim dt As DataTable = MySQLHelper.GetDataTable(ConnectionString, Sql)
        Return dt
    End Function

    ''' <summary>
    ''' Lists issues with no row at all in UserDefinedValues for the given field, together with
    ''' their category name. Only a missing row counts, so a row holding an empty value is treated
    ''' as present. The inner join to categories drops issues whose category ID has no match.
    ''' </summary>
    Public Function GetServiceIssuesWithoutUDFValue(ConnectionString As String, UDFFieldID As Integer) As DataTable
        Dim MySQLHelper As New MySQLHelper
        Dim Sql As String
        Sql = "SELECT I.ServiceManagerIssueID, I.Title, I.ServiceManagerCategoryID, C.NAME From ServiceManagerIssues I " &
            "INNER Join ServiceManagerCategories C ON I.ServiceManagerCategoryID = C.ServiceManagerCategoryID " &
            "Where Not EXISTS( " &
            "Select * From UserDefinedValues UDV " &
            "Where UDV.UserDefinedFieldID = " & UDFFieldID.ToString() & " And I.ServiceManagerIssueID = UDV.EntityKeyID)"

        ' Debug.Print writes the query text to the debug listeners only in builds where DEBUG is
        ' defined.
        Debug.Print(Sql)

        Return MySQLHelper.GetDataTable(ConnectionString, Sql)

    End Function
    ''' <summary>
    ''' Delegates to UserDefinedFields.GetUserDefinedFieldComboList for the type field's ID; the
    ''' table returned is whatever that method builds.
    ''' </summary>
    Public Function GetServiceIssuesTypes(RestURL As String, APIToken As String, ServiceIssueTypeUDFID As Integer) As DataTable

        Dim UserDefinedFieldObj As New UserDefinedFields
        Dim PFDataSystem As New PFDataSystem
        Dim dt As DataTable
        dt = UserDefinedFieldObj.GetUserDefinedFieldComboList(RestURL, APIToken, ServiceIssueTypeUDFID)
        Return dt

    End Function
    ''' <summary>
    ''' Posts one user-defined value for an issue to /ServiceManagerIssues/{id}/UserDefinedValues.
    ''' The body is a whole new ServiceManager serialized with default settings. Besides
    ''' UserDefinedFieldID, ParentID and Value, it therefore carries every other public property at
    ''' its default: zeros, Date.MinValue, empty lists and null strings.
    ''' </summary>
    Public Function UpdateUserDefinedField(RestURL As String,
                                APIToken As String, ServiceManagerIssueID As Integer, UserDefinedFieldID As Integer, UserDefinedValue As String) As PFDataResponse
        Dim RentManagerHelper As New RentManagerAPIHelper, RMDataResponse As New PFDataResponse
        Dim RestEndPoint As String, ReturnObjectString As String
        Dim RMAPIResponse As RMAPIResponse
        Dim UserDefinedFieldSave As New ServiceManager

        RestEndPoint = "/ServiceManagerIssues/" & ServiceManagerIssueID & "/UserDefinedValues"

        UserDefinedFieldSave.UserDefinedFieldID = UserDefinedFieldID
        UserDefinedFieldSave.ParentID = ServiceManagerIssueID
        UserDefinedFieldSave.Value = UserDefinedValue
        ReturnObjectString = JsonConvert.SerializeObject(UserDefinedFieldSave)

        RMAPIResponse = RentManagerHelper.PostRentManagerData(RestURL, APIToken, RestEndPoint, ReturnObjectString, Nothing)

        RMDataResponse.ProcessRMAPIError(RMAPIResponse, False)

        Return RMDataResponse
    End Function
    ''' <summary>
    ''' Stores ReviewedDate as the issue's reviewed user-defined value, but only for an issue found
    ''' by the database lookup and marked closed there. ReturnCode -1 means the issue is still open,
    ''' and -2 means the lookup did not return exactly one row; neither case contacts the API.
    ''' Otherwise the result of UpdateUserDefinedField is returned.
    ''' </summary>
    Public Function UpdateReviewedFlag(RestURL As String, APIToken As String, ConnectionString As String,
                         ServiceManagerIssueID As Integer, ServiceIssueUDFIDReviewed As Integer,
                         ServiceIssueUDFIDType As Integer, PropertyUDFIDMaintenanceZone As Integer, ReviewedDate As Date) As PFDataResponse
        Dim PFDataSystem As New PFDataSystem
        Dim sReviewedDate As String
        Dim RMDataresponse As New PFDataResponse
        Dim dt As DataTable

        ' The date is stored as the text from Date.ToString(), so its format follows the current
        ' culture; the Reviewed filters only test whether that text is empty.
        If IsDate(ReviewedDate) Then
            sReviewedDate = ReviewedDate.ToString()
        Else
            sReviewedDate = ""
        End If

        ' GetServiceIssue is used here for its row count and IsClosed column; the UDF and zone IDs
        ' only shape extra columns of that query.
        dt = GetServiceIssue(ConnectionString, ServiceManagerIssueID, ServiceIssueUDFIDReviewed, ServiceIssueUDFIDType, PropertyUDFIDMaintenanceZone)
        If dt.Rows.Count = 1 Then
            ' CType converts the database value to Boolean, with any nonzero number becoming True.
            If CType(dt(0).Item("IsClosed"), Boolean) Then
                RMDataresponse = UpdateUserDefinedField(RestURL, APIToken, ServiceManagerIssueID, ServiceIssueUDFIDReviewed, sReviewedDate)
            Else
                RMDataresponse.ReturnCode = -1
                RMDataresponse.ErrorMessage = "Cannot mark a service issue as Reviewed until it has been closed."
            End If
        Else
            RMDataresponse.ReturnCode = -2
            RMDataresponse.ErrorMessage = "Service issue " & ServiceManagerIssueID.ToString() & " does not exist."
        End If
        Return RMDataresponse
    End Function
    ''' <summary>
    ''' True only when the lookup returns at least one row and that row's ServiceManagerIssueID is
    ''' numeric. Because of the shared inner joins, an issue lacking a status, category,
    ''' assigned-user or priority match is reported as not existing.
    ''' </summary>
    Public Function ServiceIssueExists(ConnectionString As String, ServiceManagerIssueID As Integer, ServiceIssueUDFIDReviewedDate As Integer,
                                       ServiceIssueUDFIDType As Integer, PropertyUDFIDMaintenanceZone As Integer) As Boolean

        Dim dt As DataTable = GetServiceIssue(ConnectionString, ServiceManagerIssueID,
                   ServiceIssueUDFIDReviewedDate, ServiceIssueUDFIDType, PropertyUDFIDMaintenanceZone)
        If dt.Rows.Count <= 0 Then
            Return False
        Else
            If IsNumeric(dt(0).Item("ServiceManagerIssueID")) Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Pulls the issue number that follows the first '#' in free text. It returns -1 when there is
    ''' no '#', -2 when '#' is the last character, -3 when the character after it is not a digit,
    ''' and otherwise the number. For example, "Paid #482 plumbing" gives 482, and "x #a #5" gives
    ''' -3 because only the first '#' is examined. A Nothing memo throws, and a digit run too large
    ''' for Int32 makes Convert.ToInt32 throw OverflowException.
    ''' </summary>
    Public Function ExtractServiceIssueFromMemo(Memo As String) As Integer
        '** Find the first instance of a hashtag
        Dim FirstHashTagLoc As Integer
        Dim CurIssueLoc As Integer
        Dim CurChar As Char
        Dim CurIssueNumberString As String
        Dim ThereIsAMore As Boolean
        Dim CurIssueNumberInteger As Integer
        Dim MemoLen As Integer

        '** Is there a hash in the memo string?
        FirstHashTagLoc = Memo.IndexOf("#")
        If FirstHashTagLoc < 0 Then
            Return -1
        End If

        '** Does the hash come at the end of the memo
        MemoLen = Memo.Length
        If FirstHashTagLoc + 1 = MemoLen Then
            Return -2
        End If

        '** Extract numerals from the string until we find a non-numeral
        CurIssueLoc = FirstHashTagLoc + 1
        CurIssueNumberString = ""
        ' Appends digits one at a time and stops at the first non-digit or at the end of the text.
        ' The body runs at least once, which the -2 check allows by guaranteeing a character after
        ' the '#'. For "#12" the loop reads '1' and '2', then stops when CurIssueLoc reaches the
        ' length 3.
        Do
            CurChar = Memo(CurIssueLoc)
            If IsNumeric(CurChar) Then
                ThereIsAMore = True
                CurIssueNumberString &= CurChar
            Else
                ThereIsAMore = False
            End If
            CurIssueLoc += 1
        Loop While ThereIsAMore And CurIssueLoc < MemoLen

        '** Did we get something?
        If CurIssueNumberString.Length <= 0 Then
            Return -3
        End If

        CurIssueNumberInteger = Convert.ToInt32(CurIssueNumberString)
        Return CurIssueNumberInteger

    End Function
    ''' <summary>
    ''' Builds the shared SELECT list, whose column order matters because callers sort by ORDER BY
    ''' ordinals. Here 1 is ServiceManagerIssueID, 8 Category, 10 Property, 12 Unit and 26 Priority,
    ''' and callers that append Zone make it column 27; inserting or removing a column shifts those
    ''' positions. Optional links (property, unit, tenant, vendor) fall back to -1 for IDs and ''
    ''' for names, and Reviewed and Type are per-issue user-defined values, '' when absent.
    ''' </summary>
    Private Function GetServiceIssueListSelectClause(ServiceIssueUDFIDReviewedDate As Integer, ServiceIssueUDFIDType As Integer) As String
        Dim Sql As String
        Sql = "SELECT I.ServiceManagerIssueID, I.IsClosed, I.Title, I.Description, U.username as User, S.Name as Status, " &
        "C.ServiceManagerCategoryID, C.NAME AS Category, coalesce(EP.EntityID, -1) as PropertyID, coalesce(EP.shortname, '') AS Property, " &
        "coalesce(EU.SubEntityID, -1) as UnitID, Coalesce(EU.NAME, '') AS Unit, coalesce(A.AccountID, -1) as TenantID, Coalesce(A.NAME, '') AS Resident, " &
        "I.AssignedOpenDate, I.ScheduledDate, I.DueDate, I.AssignedClosedDate, COALESCE((SELECT UDV.UDFValue From UserDefinedValues UDV " &
        "Where UDV.EntityKeyID = I.ServiceManagerIssueID And UDV.UserDefinedFieldID = " & ServiceIssueUDFIDReviewedDate.ToString() & "),'') AS Reviewed, " &
        "coalesce(A2.Name, '') As Vendor, COALESCE(( SELECT UDV2.UDFValue From UserDefinedValues UDV2 Where UDV2.EntityKeyID = I.ServiceManagerIssueID And UDV2.UserDefinedFieldID = " &
        ServiceIssueUDFIDType.ToString() & "),'') AS Type, S.ServiceManagerStatusID, U.UserID, coalesce(A2.AccountID, -1) as VendorID, " &
        "P.ServiceManagerPriorityID, P.Name as Priority "

        Return Sql
    End Function
    ''' <summary>
    ''' Shared FROM/JOIN block. Status, category, assigned user and priority are inner joins, so an
    ''' issue lacking a match in any of them is left out of every query built on this clause.
    ''' Property, unit, tenant (A), payee (A2) and project are outer joins. The block ends with
    ''' WHERE 1 = 1 so callers can append filters that each begin with AND.
    ''' </summary>
    Private Function GetServiceIssueListFromClause() As String
        Dim Sql As String

        Sql = "FROM ServiceManagerIssues I " &
            "INNER JOIN ServiceManagerStatuses S ON I.ServiceManagerStatusID = S.ServiceManagerStatusID " &
            "INNER JOIN ServiceManagerCategories C ON I.servicemanagercategoryid = C.servicemanagercategoryid " &
            "LEFT outer JOIN entities EP ON I.EntityID = EP.EntityID " &
            "LEFT outer JOIN subentities EU ON I.subentityid = EU.subentityid " &
            "LEFT OUTER JOIN accounts A ON I.accountID = A.accountID " &
            "LEFT OUTER JOIN accounts A2 ON I.PayeeAccountID = A2.AccountID " &
            "INNER JOIN Users U ON I.assignedtouserid = U.userid " &
            "INNER JOIN ServiceManagerPriorities P ON I.ServiceManagerPriorityID = P.ServiceManagerPriorityID " &
            "LEFT OUTER JOIN ServiceManagerProjects PR ON I.ServiceManagerProjectID = PR.ServiceManagerProjectID " &
            "WHERE 1 = 1 "

        Return Sql
    End Function
    ''' <summary>
    ''' For each active, non-group user holding ServiceTechRoleID, reports issues closed and tech
    ''' hours logged. The "day" figures use EndDate alone as both bounds, while the "week" figures
    ''' cover StartDate through EndDate inclusive; only the date part of each argument is used.
    ''' </summary>
    Public Function GetServiceTechScoreBoard(ConnectionString As String, StartDate As Date, EndDate As Date, ServiceTechRoleID As Integer) As DataTable
        Dim MySQLHelper As New MySQLHelper
        Dim GetDatasql As String
        Dim dt As DataTable
        ' Hours count only time rows whose check-in date is on or after the start and whose
        ' check-out date is on or before the end, so a session crossing either boundary is left
        ' out; SUM gives NULL rather than 0 for a user with no matching rows. The join to Users R
        ' keeps only role rows whose RoleID also exists as a UserID.
        GetDatasql = "SELECT U.UserName, " &
        " (SELECT COUNT(I.ServiceManagerIssueID) From ServiceManagerIssues I Where I.AssignedToUserID = U.UserID And DATE(I.AssignedClosedDate) >= '" & EndDate.ToString("yyyy-MM-dd") & "' And DATE(I.AssignedClosedDate) <= '" & EndDate.ToString("yyyy-MM-dd") & "') AS ClosedForDay, " &
        "(SELECT SUM(TT.Hours) From ServiceManagerTechTimes TT Where TT.UserID = U.UserID And DATE(TT.CheckInTime) >= '" & EndDate.ToString("yyyy-MM-dd") & "' And DATE(TT.CheckOutTime) <= '" & EndDate.ToString("yyyy-MM-dd") & "') AS HoursForDay, " &
        "(SELECT COUNT(I.ServiceManagerIssueID) From ServiceManagerIssues I Where I.AssignedToUserID = U.UserID And DATE(I.AssignedClosedDate) >= '" & StartDate.ToString("yyyy-MM-dd") & "' And DATE(I.AssignedClosedDate) <= '" & EndDate.ToString("yyyy-MM-dd") & "') AS ClosedForWeek, " &
        "(SELECT SUM(TT.Hours) From ServiceManagerTechTimes TT Where TT.UserID = U.UserID And DATE(TT.CheckInTime) >= '" & StartDate.ToString("yyyy-MM-dd") & "' And DATE(TT.CheckOutTime) <= '" & EndDate.ToString("yyyy-MM-dd") & "') AS HoursForWeek " &
        "From Users U INNER Join UserRoles UR ON U.UserID = UR.UserID " &
        "INNER Join Users R ON R.UserID = UR.RoleID WHERE U.IsActive = 1 " &
        "And U.IsGroup = 0 And UR.RoleID = " & ServiceTechRoleID.ToString() &
        " ORDER BY U.UserName "

        Debug.Print(GetDatasql)
        dt = MySQLHelper.GetDataTable(ConnectionString, GetDatasql)
        Return dt

    End Function
    ''' <summary>
    ''' Posts a history note to the issue given by History.ParentID.
    ''' DateTimeZoneHandling.Unspecified makes Newtonsoft write DateTime values with no UTC or
    ''' offset marker.
    ''' </summary>
    Public Function AddServiceIssueHistoryNote(RestURL As String, APIToken As String, History As History) As PFDataResponse
        Dim RMDataresponse As New PFDataResponse
        Dim rmAPIHelper As New RentManagerAPIHelper
        Dim ReturnObjectString As String
        Dim RestEndPoint As String
        Dim SerializeSettings As New JsonSerializerSettings
        Dim RMAPIResponse As RMAPIResponse

        SerializeSettings.DateTimeZoneHandling = DateTimeZoneHandling.Unspecified
        ReturnObjectString = JsonConvert.SerializeObject(History, SerializeSettings)
        RestEndPoint = "/ServiceManagerIssues/" & History.ParentID.ToString & "/HistoryNotes"
        RMAPIResponse = rmAPIHelper.PostRentManagerData(RestURL, APIToken, RestEndPoint, ReturnObjectString, Nothing)
        RMDataresponse.ProcessRMAPIError(RMAPIResponse, False)

        Return RMDataresponse
    End Function
    ''' <summary>
    ''' Deletes the note identified by History.HistoryID under issue History.ParentID; only those
    ''' two fields of History are read, and the ids query parameter carries the single note ID.
    ''' </summary>
    Public Function DeleteServiceIssueHistoryNote(RestURL As String, APIToken As String, History As History) As PFDataResponse
        Dim RMDataresponse As New PFDataResponse
        Dim rmAPIHelper As New RentManagerAPIHelper
        Dim RestEndPoint As String
        Dim RMAPIResponse As RMAPIResponse

        RestEndPoint = "/ServiceManagerIssues/" & History.ParentID & "/HistoryNotes?ids=" & History.HistoryID.ToString
        RMAPIResponse = rmAPIHelper.DeleteRentManagerData(RestURL, APIToken, RestEndPoint)
        RMDataresponse.ProcessRMAPIError(RMAPIResponse, False)

        Return RMDataresponse

    End Function
    ''' <summary>
    ''' Deletes the whole issue by ID through the API; the outcome is reported only through the
    ''' PFDataResponse filled by ProcessRMAPIError.
    ''' </summary>
    Public Function DeleteServiceIssue(RestURL As String, APIToken As String, IssueID As Integer) As PFDataResponse
        Dim RMDataresponse As New PFDataResponse
        Dim rmAPIHelper As New RentManagerAPIHelper
        Dim RestEndPoint As String
        Dim RMAPIResponse As RMAPIResponse

        RestEndPoint = "/ServiceManagerIssues/" & IssueID.ToString
        RMAPIResponse = rmAPIHelper.DeleteRentManagerData(RestURL, APIToken, RestEndPoint)
        RMDataresponse.ProcessRMAPIError(RMAPIResponse, False)

        Return RMDataresponse
    End Function
    ''' <summary>
    ''' Posts this instance as the body, so every public property, including ServiceManagerIssueID,
    ''' is serialized. FieldsToSave is appended unchanged after fields=, so the caller must pass it
    ''' already in query form. UserDefinedValues is named in embeds on every call, even when that
    ''' list is empty.
    ''' </summary>
    Public Function EditServiceIssue(RestURL As String, APIToken As String, FieldsToSave As String) As PFDataResponse
        Dim RMDataresponse As New PFDataResponse
        Dim rmAPIHelper As New RentManagerAPIHelper
        Dim ReturnObjectString As String
        Dim RestEndPoint As String
        Dim SerializeSettings As New JsonSerializerSettings
        Dim RMAPIResponse As RMAPIResponse

        SerializeSettings.DateTimeZoneHandling = DateTimeZoneHandling.Unspecified
        ReturnObjectString = JsonConvert.SerializeObject(Me, SerializeSettings)
        RestEndPoint = "/ServiceManagerIssues?embeds=UserDefinedValues&fields=" & FieldsToSave
        RMAPIResponse = rmAPIHelper.PostRentManagerData(RestURL, APIToken, RestEndPoint, ReturnObjectString, Nothing)
        RMDataresponse.ProcessRMAPIError(RMAPIResponse, False)

        Return RMDataresponse
    End Function
    ''' <summary>
    ''' Same request as EditServiceIssue, but for many issues at once: the list is serialized as one
    ''' JSON array and sent in a single post with one shared field list, and one PFDataResponse
    ''' covers the whole batch.
    ''' </summary>
    Public Function EditServiceIssues(RestURL As String, APIToken As String, ServiceIssues As List(Of ServiceManager), FieldsToSave As String) As PFDataResponse
        Dim RMDataresponse As New PFDataResponse
        Dim rmAPIHelper As New RentManagerAPIHelper
        Dim ReturnObjectString As String
        Dim RestEndPoint As String
        Dim SerializeSettings As New JsonSerializerSettings
        Dim RMAPIResponse As RMAPIResponse

        SerializeSettings.DateTimeZoneHandling = DateTimeZoneHandling.Unspecified
        ReturnObjectString = JsonConvert.SerializeObject(ServiceIssues, SerializeSettings)
        RestEndPoint = "/ServiceManagerIssues?embeds=UserDefinedValues&fields=" & FieldsToSave
        RMAPIResponse = rmAPIHelper.PostRentManagerData(RestURL, APIToken, RestEndPoint, ReturnObjectString, Nothing)
        RMDataresponse.ProcessRMAPIError(RMAPIResponse, False)

        Return RMDataresponse
    End Function
    ''' <summary>
    ''' Creates an issue from this instance's properties, naming in the embeds query only the child
    ''' lists that have items. With one user-defined value and one linked unit, the endpoint becomes
    ''' /ServiceManagerIssues/?embeds=UserDefinedValues,ServiceManagerIssueLinkedUnits; with all
    ''' four lists empty, no query string is added.
    ''' </summary>
    Public Function CreateServiceIssue(RestURL As String, APIToken As String) As PFDataResponse
        Dim RentManagerHelper As New RentManagerAPIHelper
        Dim RMDataResponse As New PFDataResponse
        Dim RestEndPoint As String
        Dim SerializeSettings As New JsonSerializerSettings
        Dim ServiceIssueJson As String
        Dim RMAPIResponse As RMAPIResponse

        RestEndPoint = "/ServiceManagerIssues/"
        ' The sum works as an any-non-empty test, so ?embeds= is added only when at least one name
        ' will follow, and the trim of the last character always removes a comma.
        If UserDefinedValues.Count + ServiceManagerIssueLinkedProperties.Count + ServiceManagerIssueLinkedUnits.Count + ServiceManagerIssueLinkedTenants.Count > 0 Then
            RestEndPoint &= "?embeds="
            If UserDefinedValues.Count > 0 Then
                RestEndPoint &= "UserDefinedValues,"
            End If
            If ServiceManagerIssueLinkedProperties.Count > 0 Then
                RestEndPoint &= "ServiceManagerIssueLinkedProperties,"
            End If
            If ServiceManagerIssueLinkedUnits.Count > 0 Then
                RestEndPoint &= "ServiceManagerIssueLinkedUnits,"
            End If
            If ServiceManagerIssueLinkedTenants.Count > 0 Then
                RestEndPoint &= "ServiceManagerIssueLinkedTenants,"
            End If
            'trim off the last comma
            RestEndPoint = Left(RestEndPoint, Len(RestEndPoint) - 1)
        End If

        SerializeSettings.DateTimeZoneHandling = DateTimeZoneHandling.Unspecified
        ' Dates are serialized without a time-zone marker, as in the other posting methods.
        ServiceIssueJson = JsonConvert.SerializeObject(Me, SerializeSettings)

        RMAPIResponse = RentManagerHelper.PostRentManagerData(RestURL, APIToken, RestEndPoint, ServiceIssueJson, Nothing)

        RMDataResponse.ProcessRMAPIError(RMAPIResponse, False)

        Return RMDataResponse

    End Function
    ''' <summary>
    ''' Lists active users in a role with a count of their open issues (IsClosed = 0), ordered by
    ''' "LastName, FirstName". MySQL's CONCAT returns NULL when either name is NULL, so such users
    ''' get a NULL FullName and sort first.
    ''' </summary>
    Public Function GetUsersAndServiceIssueCountForRole(ConnectionString As String, RoleID As Integer) As DataTable
        Dim MySQLHelper As New MySQLHelper
        Dim Sql As String
        Sql = "SELECT U.UserID, UR.RoleID, U.UserName, U.FirstName, U.LastName, U.Email, " &
        "CONCAT(U.LastName, ', ', U.FirstName) AS FullName, " &
        "(SELECT COUNT(*) From servicemanagerissues I Where I.AssignedToUserID = U.UserID And I.IsClosed = 0) AS NumIssues " &
        "From UserRoles UR INNER Join users U ON UR.userID = U.UserID WHERE U.IsActive = 1 And UR.RoleID = " & RoleID.ToString() & " ORDER BY FullName "

        Debug.Print(Sql)

        Return MySQLHelper.GetDataTable(ConnectionString, Sql)

    End Function
    ''' <summary>
    ''' Returns issues assigned to one user, by default only open ones; with OpenServiceIssuesOnly
    ''' False, closed ones are included too. It adds Zone as column 27 and total tech Hours as
    ''' column 28, which is NULL when the issue has no time rows.
    ''' </summary>
    Public Function GetServiceIssuesForUser(ConnectionString As String, UserID As Integer, ServiceIssueUDFIDReviewedDate As Integer,
                ServiceIssueUDFIDType As Integer, PropertyUDFIDMaintenanceZone As Integer, Optional OpenServiceIssuesOnly As Boolean = True) As DataTable

        ' ** This function returns the open service issues that are assigned to the user identified by the UserID Property
        Dim MySQLHelper As New MySQLHelper
        Dim Sql As String

        Sql = GetServiceIssueListSelectClause(ServiceIssueUDFIDReviewedDate, ServiceIssueUDFIDType)
        Sql &= ", COALESCE((SELECT UDV.UDFValue From UserDefinedValues UDV Where UDV.EntityKeyID = EP.EntityID And UDV.UserDefinedFieldID = " & PropertyUDFIDMaintenanceZone.ToString() & "),'') AS Zone "
        Sql &= ", (Select sum(TT.Hours) from ServiceManagerTechTimes TT Where TT.ServiceManagerIssueID = I.ServiceManagerIssueID) as Hours "
        Sql &= GetServiceIssueListFromClause()

        Sql &= "AND I.AssignedToUserID = " & UserID.ToString() & " " & If(OpenServiceIssuesOnly, "AND I.IsClosed = 0 ", "")
        ' Ordinals from the shared select list: 27 Zone, 10 Property, 12 Unit, 8 Category, 1
        ' ServiceManagerIssueID.
        Sql &= "ORDER BY 27, 10, 12, 8, 1"

        Debug.Print(Sql)

        Return MySQLHelper.GetDataTable(ConnectionString, Sql)

    End Function
    ''' <summary>
    ''' Returns open issues assigned to any user ID in UnassignedServiceIssueUserIDs, a
    ''' comma-separated list. It applies the same turnover switch as GetServiceIssuesForFilter,
    ''' where the default -1 applies none. Unless IncludeOfficeType is True, it leaves out issues
    ''' whose type value is exactly 'Office'.
    ''' </summary>
    Public Function GetOpenUnAssignedServiceIssues(ConnectionString As String, ServiceIssueUDFIDReviewedDate As Integer,
                                ServiceIssueUDFIDType As Integer, UnassignedServiceIssueUserIDs As String, PropertyUDFIDMaintenanceZone As Integer, TurnoverCategoryID As Integer, Optional IncludeOfficeType As Boolean = False, Optional TurnoverInclusion As Integer = -1) As DataTable

        Dim MySQLHelper As New MySQLHelper
        Dim Sql As String

        Sql = GetServiceIssueListSelectClause(ServiceIssueUDFIDReviewedDate, ServiceIssueUDFIDType)
        Sql &= ", COALESCE((SELECT UDV.UDFValue From UserDefinedValues UDV Where UDV.EntityKeyID = EP.EntityID And UDV.UserDefinedFieldID = " & PropertyUDFIDMaintenanceZone.ToString() & "),'') AS Zone "
        Sql &= GetServiceIssueListFromClause()

        ' The regex strips every character other than digits, commas, whitespace and '-' before
        ' the list goes into IN (...). For example, "12, 15;x" becomes "12, 15", and Nothing
        ' becomes an empty list.
        Sql &= "AND I.AssignedToUserID IN (" & Regex.Replace(If(UnassignedServiceIssueUserIDs, String.Empty), "[^0-9,\s-]", String.Empty) & ") AND I.IsClosed = 0 "
        '** Turnover Inclusion
        If TurnoverInclusion = 0 Then
            'Include Turnover Only
            Sql &= "AND I.ServiceManagerCategoryID = " & TurnoverCategoryID & " "
        ElseIf TurnoverInclusion = 1 Then
            'Exclude Turnover
            Sql &= "AND I.ServiceManagerCategoryID <> " & TurnoverCategoryID & " "
        End If

        If Not IncludeOfficeType Then
            ' Issues with no type value COALESCE to '' and are therefore kept by this <> 'Office'
            ' test.
            Sql &= "AND Coalesce((SELECT UDV2.UDFValue From UserDefinedValues UDV2 Where UDV2.EntityKeyID = I.ServiceManagerIssueID And UDV2.UserDefinedFieldID = " & ServiceIssueUDFIDType & "),'') <> 'Office' "
        End If
        ' Same ordinal sort as GetServiceIssuesForUser; Zone is again column 27 because it is the
        ' first column appended after the shared list.
        Sql &= "ORDER BY 27, 10, 12, 8, 1"

        Debug.Print(Sql)

        Return MySQLHelper.GetDataTable(ConnectionString, Sql)
    End Function
    ''' <summary>
    ''' Returns issues linked to a make-ready post through MakeReadyPostItems, one row per post
    ''' item, with action, status, hours and type. The query uses its own column list and joins
    ''' instead of the shared clauses. Here A is the payee (Vendor) and A2 the tenant (Resident),
    ''' the reverse of the shared FROM clause.
    ''' </summary>
    Public Function GetServiceIssuesForMakeReadyUnit(ConnectionString As String, MakeReadyPostID As Integer,
      ServiceIssueUDFIDType As Integer, MaintenanceMakeReadyActionIDs As String, WhichMakeReadyActionIDsToUse As MakeReady.MakeReadyActionIDsToUse,
     Optional OpenServiceIssuesOnly As Boolean = False) As DataTable
        Dim MySQLHelper As New MySQLHelper
        Dim Sql As String

        ' ** This function returns the service issues linked to a makeready post

        Sql = "Select I.ServiceManagerIssueID, MP.MakeReadyPostID, MPI.MakeReadyTemplateItemID, MRA.MakeReadyActionID, " _
                & "I.Title, U.UserID, I.ServiceManagerStatusID, I.ServiceManagerCategoryID, I.Description, U.UserName as User, " _
                & "s.Name As Status, (Select Sum(TT.Hours ) From ServiceManagerTechTimes TT Where TT.ServiceManagerIssueID = I.ServiceManagerIssueID) As Hours, " _
                & "I.ScheduledDate, I.DueDate, I.AssignedClosedDate, coalesce(I.EntityID, -1) As PropertyID, " & _
                "coalesce(EP.ShortName, '') As Property, coalesce(I.SubEntityID, -1) As UnitID, coalesce(EU.Name, '') As Unit, " _
                & "coalesce(I.AccountID, -1) As TenantID, coalesce(A2.Name, '') As Resident, coalesce(I.PayeeAccountID, -1) As VendorID, " _
                & "coalesce(A.Name, '') As Vendor, COALESCE(( Select UDV2.UDFValue From UserDefinedValues UDV2 Where UDV2.EntityKeyID = I.ServiceManagerIssueID And UDV2.UserDefinedFieldID = " &
                  ServiceIssueUDFIDType.ToString() & "),'') AS Type, P.ServiceManagerPriorityID, P.Name as Priority " _
                & "From MakeReadyPostItems MPI INNER Join MakeReadyPosts MP ON MPI.MakeReadyPostID = MP.MakeReadyPostID " _
                & "INNER Join MakeReadyActions MRA ON MPI.MakeReadyActionID = MRA.MakeReadyActionID " _
                & "INNER Join ServiceManagerIssues I ON MPI.ServiceIssueID = I.ServiceManagerIssueID " _
                & "INNER Join Users U ON I.AssignedToUserID = U.UserID " _
                & "INNER Join ServiceManagerStatuses S ON I.ServiceManagerStatusID = S.ServiceManagerStatusID " _
                & "Left OUTER JOIN Accounts A On I.PayeeAccountID = A.AccountID " _
                & "LEFT outer JOIN entities EP ON I.EntityID = EP.EntityID " _
                & "LEFT outer JOIN subentities EU ON I.subentityid = EU.subentityid " _
                & "LEFT OUTER JOIN accounts A2 ON I.accountID = A2.accountID " _
                & "INNER JOIN ServiceManagerPriorities P ON I.ServiceManagerPriorityID = P.ServiceManagerPriorityID " _
                & "WHERE MP.MakeReadyPostID = " & MakeReadyPostID.ToString() & " "

        ' Both applies no action filter, NonMaintenance keeps actions NOT IN the
        ' MaintenanceMakeReadyActionIDs list, and any other choice keeps only actions in it. The
        ' list is first reduced to digits, commas, whitespace and '-'.
        If WhichMakeReadyActionIDsToUse <> MakeReady.MakeReadyActionIDsToUse.Both Then
            Sql &= "And MPI.MakeReadyActionID " & If(WhichMakeReadyActionIDsToUse = MakeReady.MakeReadyActionIDsToUse.NonMaintenance, "not", String.Empty) & " In (" & Regex.Replace(If(MaintenanceMakeReadyActionIDs, String.Empty), "[^0-9,\s-]", String.Empty) & ") "
        End If
        If OpenServiceIssuesOnly Then
            ' Open here means AssignedClosedDate is NULL, not IsClosed = 0 as in the other issue
            ' queries.
            Sql &= "And I.AssignedClosedDate Is NULL "
        End If

        ' Rows follow the make-ready action's SortOrder, then the issue ID.
        Sql &= "ORDER BY MRA.SortOrder, I.ServiceManagerIssueID "

        Debug.Print(Sql)
        Return MySQLHelper.GetDataTable(ConnectionString, Sql)
    End Function
    ''' <summary>
    ''' Returns one row for the post, or none if MakeReadyPostID does not exist. Closed counts its
    ''' linked issues with IsClosed = 1, and Total counts all its linked issues. Both subqueries
    ''' apply the same action filter, so Closed never exceeds Total, and with Both they count every
    ''' linked issue.
    ''' </summary>
    Public Function GetMaintenanceOpenAndTotalServiceIssueCountForMakeReadyUnit(ConnectionString As String, MakeReadyPostID As Integer,
                                                       MaintenanceMakeReadyActionIDs As String, WhichMakeReadyActionIDsToUse As MakeReady.MakeReadyActionIDsToUse) As DataTable
        Dim MySQLHelper As New MySQLHelper
        Dim Sql As String
        ' ** This function returns the count of maintenance (all maintenance specific) or non-maintenance (everything else) Service Issues
        ' ** linked to a makeready unit.

        Sql = "Select MP.MakeReadyPostID, MP.UnitID, " _
                & "(Select COUNT(*) From MakeReadyPostItems MPI INNER Join MakeReadyPosts MP2 On MPI.MakeReadyPostID = MP2.MakeReadyPostID " _
                & "INNER Join ServiceManagerIssues I On MPI.ServiceIssueID = I.ServiceManagerIssueID " _
                & "WHERE I.IsClosed = 1 "
        If WhichMakeReadyActionIDsToUse <> MakeReady.MakeReadyActionIDsToUse.Both Then
            Sql &= "AND MPI.MakeReadyActionID " & If(WhichMakeReadyActionIDsToUse = MakeReady.MakeReadyActionIDsToUse.NonMaintenance, "not", String.Empty) & " In (" & Regex.Replace(If(MaintenanceMakeReadyActionIDs, String.Empty), "[^0-9,\s-]", String.Empty) & ") "
        End If
        ' The post-ID condition comes after the optional action condition so that each subquery
        ' closes with its own parenthesis and alias.
        Sql &= "And MP2.MakeReadyPostID = " & MakeReadyPostID.ToString() & ") As Closed, "
        Sql &= "(Select COUNT(*) From MakeReadyPostItems MPI INNER Join MakeReadyPosts MP2 On MPI.MakeReadyPostID = MP2.MakeReadyPostID " _
                & "INNER Join ServiceManagerIssues I On MPI.ServiceIssueID = I.ServiceManagerIssueID WHERE MP2.MakeReadyPostID = " & MakeReadyPostID.ToString() & " "
        If WhichMakeReadyActionIDsToUse <> MakeReady.MakeReadyActionIDsToUse.Both Then
            Sql &= "AND MPI.MakeReadyActionID " & If(WhichMakeReadyActionIDsToUse = MakeReady.MakeReadyActionIDsToUse.NonMaintenance, "not", String.Empty) & " In (" & Regex.Replace(If(MaintenanceMakeReadyActionIDs, String.Empty), "[^0-9,\s-]", String.Empty) & ") "
        End If
        Sql &= ") as Total From MakeReadyPosts MP Where MP.MakeReadyPostID = " & MakeReadyPostID.ToString() & " "

        Debug.Print(Sql)
        Return MySQLHelper.GetDataTable(ConnectionString, Sql)
    End Function
    ''' <summary>
    ''' Returns every column of every issue whose chosen date column falls between FromDate and
    ''' ToDate, both inclusive and compared by date only. Unlike GetServiceIssuesForFilter, both
    ''' bounds are always applied and no tables are joined.
    ''' </summary>
    Public Function GetServiceIssuesForDateRange(ConnectionString As String, DateFilter As EnumDateFilter,
                                FromDate As Date, ToDate As Date) As DataTable
        Dim MySQLHelper As New MySQLHelper
        Dim Sql As String
        Dim FromDateString As String
        Dim ToDateString As String
        Dim DBColumn As String = ConvertEnumDateFilterToString(DateFilter)

        FromDateString = FromDate.ToString("yyyy-MM-dd")
        ToDateString = ToDate.ToString("yyyy-MM-dd")

        Sql = "Select * from " &
            "servicemanagerissues I " &
            "Where Date(I." & DBColumn & ") >= '" & FromDateString & "' AND Date(I." & DBColumn & ") <= '" & ToDateString & "' "


        Debug.Print(Sql)

        Return MySQLHelper.GetDataTable(ConnectionString, Sql)

    End Function
    ''' <summary>
    ''' Maps the enum to one of the column-name constants; a value outside the four members, which
    ''' an integer cast can produce, yields an empty string.
    ''' </summary>
    Public Function ConvertEnumDateFilterToString(DateFilter As EnumDateFilter) As String

        Select Case DateFilter
            Case EnumDateFilter.EnumDateFilterOpen
                Return DBColumnAssignedOpenDate
            Case EnumDateFilter.EnumDateFilterClose
                Return DBColumnAssignedClosedDate
            Case EnumDateFilter.EnumDateFilterDue
                Return DBColumnDueDate
            Case EnumDateFilter.EnumDateFilterScheduled
                Return DBColumnScheduledDate
            Case Else
                Return String.Empty
        End Select

    End Function
    ''' <summary>
    ''' Returns the issues in one project using the shared select and from clauses, without the Zone
    ''' column, sorted by column 1, ServiceManagerIssueID.
    ''' </summary>
    Public Function GetServiceIssuesForProject(ConnectionString As String, ProjectID As Integer, ServiceIssueUDFIDReviewedDate As Integer,
                ServiceIssueUDFIDType As Integer) As DataTable
        Dim MySQLHelper As New MySQLHelper
        Dim Sql As String
        Sql = GetServiceIssueListSelectClause(ServiceIssueUDFIDReviewedDate, ServiceIssueUDFIDType)
        Sql &= GetServiceIssueListFromClause()
        Sql &= "AND I.ServiceManagerProjectID = " & ProjectID.ToString() & " "
        Sql &= "ORDER BY 1 "
        Return MySQLHelper.GetDataTable(ConnectionString, Sql)
    End Function
    ''' <summary>
    ''' Posts an empty body to the issue's CreateAndLinkVendorBills action; the outcome is reported
    ''' only through the returned PFDataResponse.
    ''' </summary>
    Public Function CreateAndLinkVendorBills(RestURL As String, APIToken As String, IssueID As Integer) As PFDataResponse
        Dim RentManagerHelper As New RentManagerAPIHelper
        Dim RMDataResponse As New PFDataResponse
        Dim RestEndPoint As String
        Dim ServiceIssueJson As String = String.Empty
        Dim RMAPIResponse As RMAPIResponse

        RestEndPoint = "/ServiceManagerIssues/" + IssueID.ToString + "/CreateAndLinkVendorBills"

        RMAPIResponse = RentManagerHelper.PostRentManagerData(RestURL, APIToken, RestEndPoint, ServiceIssueJson, Nothing)

        RMDataResponse.ProcessRMAPIError(RMAPIResponse, False)

        Return RMDataResponse

    End Function
    ''' <summary>
    ''' Fetches the issue user-defined field definitions and passes the processed response to
    ''' UserDefinedFields.CreateUserDefinedFieldDatatable, which builds the returned table.
    ''' </summary>
    Public Function GetUserDefinedFields(RestURL As String, APIToken As String) As DataTable
        Dim rmAPIHelper As New RentManagerAPIHelper
        Dim RestEndPoint As String
        Dim RMAPIResponse As RMAPIResponse
        Dim RMDataResponse As New PFDataResponse
        RestEndPoint = "/ServiceManagerIssues/UserDefinedFields"

        RMAPIResponse = rmAPIHelper.GetRentManagerData(RestURL, APIToken, RestEndPoint)

        RMDataResponse.ProcessRMAPIError(RMAPIResponse, False)

        Dim UserDefinedFields As New UserDefinedFields

        Return UserDefinedFields.CreateUserDefinedFieldDatatable(RMDataResponse)
    End Function
    ''' <summary>
    ''' Asks the API for issues assigned to any user in UserList, requesting only the
    ''' AssignedToUserID and Title fields; an empty list returns a fresh PFDataResponse without
    ''' making any call. Filters are joined with ';', as in
    ''' IsClosed,eq,false;AssignedToUserID,in,(...), where the ID text comes from
    ''' Users.ConvertUserListToString.
    ''' </summary>
    Public Function GetServiceIssuesForUsers(RestURL As String, APIToken As String, UserList As List(Of Users), Optional OpenServiceIssuesOnly As Boolean = True) As PFDataResponse
        Dim RMDataResponse As New PFDataResponse
        Dim RentManagerHelper As New RentManagerAPIHelper
        Dim RestEndPoint As String
        Dim RMAPIResponse As RMAPIResponse

        If UserList.Count <= 0 Then
            Return RMDataResponse
        End If

        RestEndPoint = "/ServiceManagerIssues/Search?" &
            "filterExpression=" & If(OpenServiceIssuesOnly, "IsClosed,eq,false;", String.Empty) &
            "AssignedToUserID,in,(" & Users.ConvertUserListToString(UserList) & ")" &
            "&fields=AssignedToUserID,Title"
        RMAPIResponse = RentManagerHelper.GetRentManagerData(RestURL, APIToken, RestEndPoint)
        RMDataResponse.ProcessRMAPIError(RMAPIResponse, False)

        Return RMDataResponse

    End Function
End Class
