' Reads, creates, edits and deletes inspection records, either through SQL run by MySQLHelper
' against make-ready tables or through REST calls made with RentManagerAPIHelper. Each REST method
' follows the same path: build a relative URL with embeds, fields and filters, send it, pass the
' response to PFDataResponse.ProcessRMAPIError, and only when ReturnCode is 0 parse ReturnData
' with Newtonsoft.Json. Read methods return a DataTable whose columns are defined before the
' response is checked, so callers get the same schema even when the call fails or returns nothing.
' Write methods return the PFDataResponse itself. The only state involved is the instance's own
' properties, which EditInspection and CreateInspectionForTemplate serialize as the request body.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Instances act both as the data carrier whose public properties become a JSON request body and as
''' the holder of query methods; none of the query methods read the properties.
''' </summary>
Public Class Inspection

    ''' <summary>
    ''' Every public property is serialized by JsonConvert with default settings, so unset Integer
    ''' values go out as 0 and unset strings as null rather than being left out of the body.
    ''' </summary>
    Public Property InspectionID As Integer
    Public Property Description As String
    Public Property InspectionDate As DateTime
    Public Property InspectorID As Integer
    Public Property InspectionTypeID As Integer
    Public Property InspectionStatusID As Integer
    Public Property Notes As String
    ''' <summary>
    ''' Date is the Visual Basic alias of DateTime, so ScheduledDate serializes exactly like
    ''' InspectionDate.
    ''' </summary>
    Public Property ScheduledDate As Date
    Public Property PropertyID As Integer
    Public Property UnitID As Integer
    Public Property TenantID As Integer

    ''' <summary>
    ''' Returns one row per inspection area item whose StatusIsActionItem is 1, for every inspection
    ''' linked to the given make-ready post through makereadypostitems. Pics is a correlated count
    ''' of InspectionAreaItemMedia rows, so an item with no media shows 0 rather than being dropped.
    ''' The result uses the same column names as GetInspectionItemsForInspection (Area,
    ''' InspectionAreaID, InspectionAreaItemID, Item, Status, Pics, Note), though in a different
    ''' order.
    ''' </summary>
    Public Function GetInspectionItemsForMakeReady(ConnectionString As String, MakeReadyPostID As Integer) As System.Data.DataTable
        Dim _MySQLHelper As New MySQLHelper
        Dim SQL As String

        '   Initializations

        SQL = "SELECT IA.InspectionAreaID, IAI.InspectionAreaItemID, IA.Name as Area, IAI.Name as Item, " &
                    "IAI.Status, (select count(*)  " &
                    "from InspectionAreaItemMedia IM  " &
                    "where IM.InspectionAreaItemID = IAI.InspectionAreaItemID) AS Pics, " &
                    "IAI.Note From inspections I " &
                    "INNER JOIN makereadypostitems MI On MI.InspectionID = I.InspectionID " &
                    "INNER Join inspectionareas IA ON I.InspectionID = IA.InspectionID " &
                    "INNER Join inspectionareaitems IAI ON IA.InspectionAreaID = IAI.InspectionAreaID " &
                    "WHERE MI.MakeReadyPostID = " & MakeReadyPostID.ToString &
                    " And IAI.StatusIsActionItem = 1 "

        ' MakeReadyPostID is an Integer, so the concatenation only adds digits to the SQL. If one
        ' inspection is linked to the post by more than one makereadypostitems row, the join
        ' returns its items once per such row.
        GetInspectionItemsForMakeReady = _MySQLHelper.GetDataTable(ConnectionString, SQL)

    End Function

    ''' <summary>
    ''' Fetches the attachments of one inspection area item, with each attachment's Attachment
    ''' record embedded, and joins their DownloadURL values with "|". For example, two attachments
    ''' with URLs A and B produce "A|B|", which is trimmed to "A|B"; an item with no attachments
    ''' yields an empty string.
    ''' </summary>
    Public Function GetPictureURLs(RestURL As String, APIToken As String,
                           InspectionAreaItemID As Integer) As PFDataResponse
        Dim _RentManagerAPIHelper As New RentManagerAPIHelper
        Dim _PFDataResponse As New PFDataResponse
        Dim URL As String
        Dim _RMAPIResponse As RMAPIResponse
        Dim Attachments As List(Of InspectionAreaItemAttachment)
        Dim Attachment As InspectionAreaItemAttachment
        Dim URLs As String = ""

        '	Initializations

        URL = "/InspectionAreaItems/" & InspectionAreaItemID.ToString & "/InspectionAreaItemAttachments?embeds=Attachment"

        _RMAPIResponse = _RentManagerAPIHelper.GetRentManagerData(RestURL, APIToken, URL)
        ' ReturnCode, which ProcessRMAPIError sets from the response, decides whether the body is
        ' parsed. On error ReturnDataAsString is not assigned here.
        _PFDataResponse.ProcessRMAPIError(_RMAPIResponse, False)
        If _PFDataResponse.ReturnCode = 0 Then
            ' The body is expected to be a JSON array of attachment links, each carrying the
            ' embedded Attachment object requested through embeds=Attachment.
            Attachments = JsonConvert.DeserializeObject(Of Generic.List(Of InspectionAreaItemAttachment))(_RMAPIResponse.ReturnData)
            For Each Attachment In Attachments
                URLs = URLs & Attachment.Attachment.DownloadURL & "|"
            Next Attachment
            ' Removes the single trailing "|" left by the loop. The length check keeps Left from
            ' being asked for a negative length when there were no attachments.
            If Len(URLs) > 0 Then
                URLs = Left(URLs, Len(URLs) - 1)
            End If
            _PFDataResponse.ReturnDataAsString = URLs
        End If

        GetPictureURLs = _PFDataResponse

    End Function

    ''' <summary>
    ''' Returns the inspections attached to one make-ready post, limited to the listed make-ready
    ''' actions and ordered by scheduled date. Users is outer-joined, so an inspection without an
    ''' inspector still appears with a null Inspector. The inner joins on InspectionStatuses and
    ''' InspectionTypes drop any inspection whose status or type ID has no matching row.
    ''' </summary>
    Public Function GetInspectionsForMakeReadyUnit(ConnectionString As String,
                       MakeReadyPostID As Integer, MakeReadyActionIDs As String,
            Optional OpenInspectionsOnly As Boolean = False) As System.Data.DataTable
        Dim _MySQLHelper As New MySQLHelper
        Dim SQL As String
        Dim SafeActionIDs As New List(Of String)

        '   Initializations

        If MakeReadyActionIDs IsNot Nothing Then
            For Each ActionIDText As String In MakeReadyActionIDs.Split(","c)
                Dim ActionID As Integer
                If Integer.TryParse(ActionIDText.Trim, ActionID) Then SafeActionIDs.Add(ActionID.ToString)
            Next
        End If

        ' Each fragment ends with a space so the next clause does not run into it when the pieces
        ' are concatenated.
        SQL = "select IP.InspectionID, MP.MakeReadyPostID, MPI.MakeReadyTemplateItemID, MRA.MakeReadyActionID, " &
                    "IP.Description, IP.InspectorID, IP.InspectionStatusID, U.UserName as Inspector, " &
                    "IP.ScheduledDate, IP.InspectionDate, IP.CompletionDate, " &
                    "s.Name As Status, IP.Notes, IP.InspectionTypeID, T.Name as Type " &
                    "From MakeReadyPostItems MPI  " &
                    "INNER Join MakeReadyPosts MP ON MPI.MakeReadyPostID = MP.MakeReadyPostID  " &
                    "INNER Join MakeReadyActions MRA ON MPI.MakeReadyActionID = MRA.MakeReadyActionID  " &
                    "INNER Join inspections IP ON MPI.InspectionID = IP.InspectionID " &
                    "LEFT OUTER Join Users U ON IP.InspectorID = U.UserID  " &
                    "INNER Join InspectionStatuses S ON IP.InspectionStatusID = S.InspectionStatusID  " &
                    "INNER JOIN InspectionTypes T ON IP.InspectionTypeID = T.InspectionTypeID " &
                    "WHERE MPI.MakeReadyActionID In (" & String.Join(",", SafeActionIDs) & ")  And " &
                    "MP.MakeReadyPostID = " & MakeReadyPostID.ToString & " "

        ' The open-only condition has to be appended before ORDER BY because ORDER BY must be the
        ' last clause. Open means CompletionDate is null.
        If OpenInspectionsOnly Then SQL = SQL & "And IP.CompletionDate Is NULL "
        SQL = SQL & "ORDER BY IP.ScheduledDate "

        GetInspectionsForMakeReadyUnit = _MySQLHelper.GetDataTable(ConnectionString, SQL)

    End Function

    ''' <summary>
    ''' Reads the inspection's areas from the REST service with their items and item attachments
    ''' embedded, and flattens them into one row per item. The fields list limits the attachments to
    ''' their IDs, because only their count is used. With ActionItemsOnly at its default of True,
    ''' only items whose IsActionItem is true are kept; passing False keeps every item.
    ''' </summary>
    Public Function GetInspectionItemsForInspection(RestURL As String, APIToken As String, InspectionID As Integer,
                                        Optional ActionItemsOnly As Boolean = True) As System.Data.DataTable
        Dim _RentManagerAPIHelper As New RentManagerAPIHelper
        Dim _PFDataResponse As New PFDataResponse
        Dim URL As String
        Dim _RMAPIResponse As RMAPIResponse
        Dim DataTable As New System.Data.DataTable

        '   Initializations

        URL = "/InspectionAreas" &
            "?embeds=InspectionAreaItems.InspectionAreaItemAttachments" &
            "&fields=InspectionAreaID,InspectionAreaItems.InspectionAreaItemID,Name,InspectionAreaItems.Name," &
            "InspectionAreaItems.Note,InspectionAreaItems.Status,InspectionAreaItems.IsActionItem," &
            "InspectionAreaItems.InspectionAreaItemAttachments.InspectionAreaItemAttachmentID" &
            "&filters=InspectionID,eq," & InspectionID.ToString()

        _RMAPIResponse = _RentManagerAPIHelper.GetRentManagerData(RestURL, APIToken, URL)
        _PFDataResponse.ProcessRMAPIError(_RMAPIResponse, False)
        ' The columns are added before ReturnCode is checked, so a failed or empty call still
        ' returns a table with the full schema and no rows.
        With DataTable
            .Columns.Add("Area", Type.GetType("System.String"))
            .Columns.Add("InspectionAreaID", Type.GetType("System.Int32"))
            .Columns.Add("InspectionAreaItemID", Type.GetType("System.Int32"))
            .Columns.Add("Item", Type.GetType("System.String"))
            .Columns.Add("Status", Type.GetType("System.String"))
            .Columns.Add("Pics", Type.GetType("System.Int32"))
            .Columns.Add("Note", Type.GetType("System.String"))
        End With
        If _PFDataResponse.ReturnCode = 0 And Not String.IsNullOrEmpty(_RMAPIResponse.ReturnData) Then
            Dim JsonArray As JArray = JArray.Parse(_RMAPIResponse.ReturnData)
            ' Each array element is one area; its Name and InspectionAreaID are repeated on every
            ' row built from its items.
            For Each JsonAreaElement As JObject In JsonArray
                Dim JsonItemsArray As JArray = JsonAreaElement("InspectionAreaItems")
                ' Areas with no items contribute no rows.
                If JsonItemsArray.Count > 0 Then
                    For Each JsonItemsElement As JObject In JsonItemsArray
                        ' The JToken is converted to Boolean through Json.NET's explicit
                        ' conversion.
                        Dim IsActionItem As Boolean = JsonItemsElement("IsActionItem")
                        ' The filter passes a row when action items are not required or when the
                        ' item is an action item. Both operands are plain Booleans, so the
                        ' non-short-circuit Or has no side effects.
                        If (Not ActionItemsOnly) Or IsActionItem Then
                            Dim Row As System.Data.DataRow = DataTable.NewRow
                            Row("Area") = JsonAreaElement("Name")
                            Row("InspectionAreaID") = JsonAreaElement("InspectionAreaID")
                            Row("InspectionAreaItemID") = JsonItemsElement("InspectionAreaItemID")
                            Row("Item") = JsonItemsElement("Name")
                            Row("Note") = JsonItemsElement("Note")
                            Row("Status") = JsonItemsElement("Status")
                            Dim JsonPictureArray As JArray = JsonItemsElement("InspectionAreaItemAttachments")
                            ' Pics is the number of embedded attachment entries for the item,
                            ' which matches the media count that the SQL version reports.
                            Row("Pics") = JsonPictureArray.Count
                            DataTable.Rows.Add(Row)
                        End If
                    Next
                End If
            Next
        End If

        GetInspectionItemsForInspection = DataTable

    End Function

    ''' <summary>
    ''' Posts this instance to /Inspections. The JSON body always carries every public property, and
    ''' FieldsToSave is appended as given as the fields query parameter, for example
    ''' "Notes,InspectionStatusID". The outcome, including any service error, comes back only
    ''' through the returned PFDataResponse.
    ''' </summary>
    Public Function EditInspection(RestURL As String, APIToken As String,
                  FieldsToSave As String) As PFDataResponse
        Dim _PFDataResponse As New PFDataResponse
        Dim _RentManagerAPIHelper As New RentManagerAPIHelper
        Dim URL As String
        Dim Settings As JsonSerializerSettings
        Dim JSON As String
        Dim _RMAPIResponse As RMAPIResponse

        ' With DateTimeZoneHandling.Unspecified, Json.NET writes DateTime values without a UTC or
        ' offset suffix, so the clock values in the properties are sent as they are.
        Settings = New JsonSerializerSettings With {
                .DateTimeZoneHandling = DateTimeZoneHandling.Unspecified
            }
        JSON = JsonConvert.SerializeObject(Me, Settings)
        URL = "/Inspections" &
            "?fields=" & FieldsToSave

        _RMAPIResponse = _RentManagerAPIHelper.PostRentManagerData(RestURL, APIToken, URL,
                                                                   JSON, Nothing)
        _PFDataResponse.ProcessRMAPIError(_RMAPIResponse, False)

        EditInspection = _PFDataResponse

    End Function

    ''' <summary>
    ''' Lists users flagged as inspectors, ordered by Username. Filters in the URL are joined with
    ''' ";", so ActiveOnly True yields "&amp;filters=IsInspector,eq,1;IsActive,eq,1" and False
    ''' leaves only the IsInspector filter.
    ''' </summary>
    Public Function GetInspectors(RestURL As String, APIToken As String, Optional ActiveOnly As Boolean = True) As System.Data.DataTable
        Dim _RentManagerAPIHelper As New RentManagerAPIHelper
        Dim _PFDataResponse As New PFDataResponse
        Dim URL As String
        Dim _RMAPIResponse As RMAPIResponse
        Dim DataTable As New System.Data.DataTable

        '   Initializations

        URL = "/Users" &
                "?orderingOptions=Username" &
                "&fields=Email,Firstname,Lastname,UserID,Username" &
                "&filters=IsInspector,eq,1" &
                    If(ActiveOnly, ";IsActive,eq,1", String.Empty)

        _RMAPIResponse = _RentManagerAPIHelper.GetRentManagerData(RestURL, APIToken, URL)
        _PFDataResponse.ProcessRMAPIError(_RMAPIResponse, False)

        ' The DataTable column names differ in case from the JSON names (UserName versus Username,
        ' LastName versus Lastname), so the mapping below must keep both spellings straight.
        With DataTable
            .Columns.Add("UserID", Type.GetType("System.Int32"))
            .Columns.Add("UserName", Type.GetType("System.String"))
            .Columns.Add("LastName", Type.GetType("System.String"))
            .Columns.Add("FirstName", Type.GetType("System.String"))
            .Columns.Add("Email", Type.GetType("System.String"))
            .Columns.Add("UserFullName", Type.GetType("System.String"))
        End With
        If _PFDataResponse.ReturnCode = 0 And Not String.IsNullOrEmpty(_RMAPIResponse.ReturnData) Then
            Dim JsonArray As JArray = JArray.Parse(_RMAPIResponse.ReturnData)
            For Each JsonElement As JObject In JsonArray
                Dim Row As System.Data.DataRow = DataTable.NewRow
                Row("UserID") = JsonElement("UserID")
                Row("UserName") = JsonElement("Username")
                Row("LastName") = JsonElement("Lastname")
                Row("FirstName") = JsonElement("Firstname")
                Row("Email") = JsonElement("Email")
                ' UserFullName is built as "Last, First". For example, Lastname "Doe" and
                ' Firstname "Ann" give "Doe, Ann".
                Row("UserFullName") = Row("LastName") & ", " & Row("FirstName")
                DataTable.Rows.Add(Row)
            Next
        End If

        GetInspectors = DataTable

    End Function

    ''' <summary>
    ''' Returns every inspection status with its final-status flag and sort order. The service's
    ''' Name field is exposed as column Status, and IsFinalStatus is stored in an Int32 column.
    ''' </summary>
    Public Function GetInspectionStatuses(RestURL As String, APIToken As String) As System.Data.DataTable
        Dim _RentManagerAPIHelper As New RentManagerAPIHelper
        Dim _PFDataResponse As New PFDataResponse
        Dim URL As String
        Dim _RMAPIResponse As RMAPIResponse
        Dim DataTable As New System.Data.DataTable

        '   Initializations

        URL = "/InspectionStatuses" &
                "?fields=InspectionStatusID,IsFinalStatus,Name,SortOrder"

        _RMAPIResponse = _RentManagerAPIHelper.GetRentManagerData(RestURL, APIToken, URL)
        _PFDataResponse.ProcessRMAPIError(_RMAPIResponse, False)
        With DataTable
            .Columns.Add("InspectionStatusID", Type.GetType("System.Int32"))
            .Columns.Add("IsFinalStatus", Type.GetType("System.Int32"))
            .Columns.Add("Status", Type.GetType("System.String"))
            .Columns.Add("SortOrder", Type.GetType("System.Int32"))
        End With
        If _PFDataResponse.ReturnCode = 0 And Not String.IsNullOrEmpty(_RMAPIResponse.ReturnData) Then
            Dim JsonArray As JArray = JArray.Parse(_RMAPIResponse.ReturnData)
            For Each JsonElement As JObject In JsonArray
                Dim Row As System.Data.DataRow = DataTable.NewRow
                Row("InspectionStatusID") = JsonElement("InspectionStatusID")
                Row("IsFinalStatus") = JsonElement("IsFinalStatus")
                Row("Status") = JsonElement("Name")
                Row("SortOrder") = JsonElement("SortOrder")
                DataTable.Rows.Add(Row)
            Next
        End If

        GetInspectionStatuses = DataTable

    End Function

    ''' <summary>
    ''' Returns every inspection type, exposing the service's Name field as column Type so it lines
    ''' up with the Type column in the other inspection queries.
    ''' </summary>
    Public Function GetInspectionTypes(RestURL As String, APIToken As String) As System.Data.DataTable
        Dim _RentManagerAPIHelper As New RentManagerAPIHelper
        Dim _PFDataResponse As New PFDataResponse
        Dim URL As String
        Dim _RMAPIResponse As RMAPIResponse
        Dim DataTable As New System.Data.DataTable

        '   Initializations

        URL = "/InspectionTypes" &
                "?fields=InspectionTypeID,Name"

        _RMAPIResponse = _RentManagerAPIHelper.GetRentManagerData(RestURL, APIToken, URL)
        _PFDataResponse.ProcessRMAPIError(_RMAPIResponse, False)
        With DataTable
            .Columns.Add("InspectionTypeID", Type.GetType("System.Int32"))
            .Columns.Add("Type", Type.GetType("System.String"))
        End With
        If _PFDataResponse.ReturnCode = 0 And Not String.IsNullOrEmpty(_RMAPIResponse.ReturnData) Then
            Dim JsonArray As JArray = JArray.Parse(_RMAPIResponse.ReturnData)
            For Each JsonElement As JObject In JsonArray
                Dim Row As System.Data.DataRow = DataTable.NewRow
                Row("InspectionTypeID") = JsonElement("InspectionTypeID")
                Row("Type") = JsonElement("Name")
                DataTable.Rows.Add(Row)
            Next
        End If

        GetInspectionTypes = DataTable

    End Function

    ''' <summary>
    ''' Returns every inspection template, exposing Name as column Template. The IDs are the values
    ''' CreateInspectionForTemplate expects.
    ''' </summary>
    Public Function GetInspectionTemplates(RestURL As String, APIToken As String) As System.Data.DataTable
        Dim _RentManagerAPIHelper As New RentManagerAPIHelper
        Dim _PFDataResponse As New PFDataResponse
        Dim URL As String
        Dim _RMAPIResponse As RMAPIResponse
        Dim DataTable As New System.Data.DataTable

        '   Initializations

        URL = "/InspectionTemplates" &
                "?fields=InspectionTemplateID,Name"

        _RMAPIResponse = _RentManagerAPIHelper.GetRentManagerData(RestURL, APIToken, URL)
        _PFDataResponse.ProcessRMAPIError(_RMAPIResponse, False)
        With DataTable
            .Columns.Add("InspectionTemplateID", Type.GetType("System.Int32"))
            .Columns.Add("Template", Type.GetType("System.String"))
        End With
        If _PFDataResponse.ReturnCode = 0 And Not String.IsNullOrEmpty(_RMAPIResponse.ReturnData) Then
            Dim JsonArray As JArray = JArray.Parse(_RMAPIResponse.ReturnData)
            For Each JsonElement As JObject In JsonArray
                Dim Row As System.Data.DataRow = DataTable.NewRow
                Row("InspectionTemplateID") = JsonElement("InspectionTemplateID")
                Row("Template") = JsonElement("Name")
                DataTable.Rows.Add(Row)
            Next
        End If

        GetInspectionTemplates = DataTable

    End Function

    ''' <summary>
    ''' Lists inspections, with their property, unit, tenant, inspector, type and status embedded,
    ''' and flattens each into one row. Filters are combined with ";". For example, properties 4 and
    ''' 9 with status 2 give "&amp;filters=PropertyID,in,(4,9);InspectionStatusID,eq,2". An empty
    ''' property list with status -1 adds no filter at all, and status -1 on its own means any
    ''' status.
    ''' </summary>
    Public Function GetInspectionsForPropertiesAndStatus(RestURL As String, APIToken As String,
                                PropertyIDs As List(Of Properties),
                                InspectionStatusID As Integer) As System.Data.DataTable
        Dim _RentManagerAPIHelper As New RentManagerAPIHelper
        Dim URL As String
        Dim _RMAPIResponse As RMAPIResponse
        Dim _PFDataResponse As New PFDataResponse
        Dim DataTable As New System.Data.DataTable

        '   Initializations

        URL = "/Inspections" &
                    "?embeds=Inspector,Property,Status,Tenant,Type,Unit" &
                    "&fields=CompletionDate,ScheduledDate,CreateDate,Description,InspectionDate,InspectionID,Notes,Property.PropertyID," &
                    "Property.Name,Property.ShortName,Unit.UnitID," &
                    "Unit.Name,Tenant.TenantID,Tenant.LastName,Tenant.Firstname,Inspector.UserID," &
                    "Inspector.Username,Type.InspectionTypeID," &
                    "Type.Name,Status.InspectionStatusID,Status.Name"
        ' The property IDs are joined with commas and the trailing comma is removed, so two
        ' properties 4 and 9 become "4,9" inside the in(...) filter.
        If PropertyIDs.Count > 0 Then
            Dim Query As String = String.Empty
            For Each [Property] As Properties In PropertyIDs
                Query = Query & [Property].PropertyID.ToString() & ","
            Next
            If Query.Length > 0 Then
                Query = Query.Remove(Query.Length - 1)
            End If
            URL = URL & "&filters=PropertyID,in,(" & Query & ")"
        End If
        ' The separator depends on whether a filters parameter already exists: ";" extends it,
        ' while "&filters=" starts it.
        If InspectionStatusID <> -1 Then
            If PropertyIDs.Count > 0 Then
                URL = URL & ";"
            Else
                URL = URL & "&filters="
            End If
            URL = URL & "InspectionStatusID,eq," & InspectionStatusID.ToString()
        End If

        _RMAPIResponse = _RentManagerAPIHelper.GetRentManagerData(RestURL, APIToken, URL)
        _PFDataResponse.ProcessRMAPIError(_RMAPIResponse, False)

        '   Define output datatable structure

        With DataTable
            .Columns.Add("Description", Type.GetType("System.String"))
            .Columns.Add("InspectionID", Type.GetType("System.Int32"))
            .Columns.Add("InspectionDate", Type.GetType("System.DateTime"))
            .Columns.Add("ScheduledDate", Type.GetType("System.DateTime"))
            .Columns.Add("CompletionDate", Type.GetType("System.DateTime"))
            .Columns.Add("CreateDate", Type.GetType("System.DateTime"))
            .Columns.Add("PropertyID", Type.GetType("System.Int32"))
            .Columns.Add("Property", Type.GetType("System.String"))
            .Columns.Add("ShortName", Type.GetType("System.String"))
            .Columns.Add("UnitID", Type.GetType("System.Int32"))
            .Columns.Add("Unit", Type.GetType("System.String"))
            .Columns.Add("TenantID", Type.GetType("System.Int32"))
            .Columns.Add("FirstName", Type.GetType("System.String"))
            .Columns.Add("LastName", Type.GetType("System.String"))
            .Columns.Add("FullName", Type.GetType("System.String"))
            .Columns.Add("InspectorID", Type.GetType("System.Int32"))
            .Columns.Add("Inspector", Type.GetType("System.String"))
            .Columns.Add("InspectionTypeID", Type.GetType("System.Int32"))
            .Columns.Add("Type", Type.GetType("System.String"))
            .Columns.Add("InspectionStatusID", Type.GetType("System.Int32"))
            .Columns.Add("Status", Type.GetType("System.String"))
            .Columns.Add("Notes", Type.GetType("System.String"))
        End With
        If _PFDataResponse.ReturnCode = 0 And Not String.IsNullOrEmpty(_RMAPIResponse.ReturnData) Then
            Dim JsonArray As JArray = JArray.Parse(_RMAPIResponse.ReturnData)
            For Each JsonElement As JObject In JsonArray

                '   Get the data row from the Inspection object

                Dim Row As System.Data.DataRow = DataTable.NewRow
                Row("InspectionID") = JsonElement("InspectionID")
                Row("Description") = JsonElement("Description")
                Row("Notes") = JsonElement("Notes")
                Row("InspectionDate") = JsonElement("InspectionDate")
                Row("ScheduledDate") = JsonElement("ScheduledDate")
                Row("CompletionDate") = JsonElement("CompletionDate")
                Row("CreateDate") = JsonElement("CreateDate")

                '   Get the data row from the related Property

                Dim JsonProperty As JObject = JsonElement("Property")
                ' An embedded object that has no values is stored as ID -1 with empty strings.
                ' Throughout this table, -1 in an ID column therefore means the inspection has no
                ' related record of that kind.
                If JsonProperty.HasValues Then
                    Row("PropertyID") = JsonProperty("PropertyID")
                    Row("Property") = JsonProperty("Name")
                    Row("ShortName") = JsonProperty("ShortName")
                Else
                    Row("PropertyID") = -1
                    Row("Property") = String.Empty
                    Row("ShortName") = String.Empty
                End If

                '   Get the data row from the related Unit

                Dim JsonUnit As JObject = JsonElement("Unit")
                If JsonUnit.HasValues Then
                    Row("UnitID") = JsonUnit("UnitID")
                    Row("Unit") = JsonUnit("Name")
                Else
                    Row("UnitID") = -1
                    Row("Unit") = String.Empty
                End If

                '   Get the data row from the related Tenant

                Dim JsonTenant As JObject = JsonElement("Tenant")
                If JsonTenant.HasValues Then
                    Row("TenantID") = JsonTenant("TenantID")
                    Row("FirstName") = JsonTenant("FirstName")
                    Row("LastName") = JsonTenant("LastName")
                    ' FullName is built as "Last, First", matching UserFullName in GetInspectors.
                    Row("FullName") = Row("LastName") & ", " & Row("FirstName")
                Else
                    Row("TenantID") = -1
                    Row("FirstName") = String.Empty
                    Row("LastName") = String.Empty
                    Row("FullName") = String.Empty
                End If

                '   Get the data row from the related Inspector

                Dim JsonInspector As JObject = JsonElement("Inspector")
                If JsonInspector.HasValues Then
                    Row("InspectorID") = JsonInspector("UserID")
                    Row("Inspector") = JsonInspector("Username")
                Else
                    Row("InspectorID") = -1
                    Row("Inspector") = String.Empty
                End If

                '   Get the data row from the Inspection Status object

                Dim JsonStatus As JObject = JsonElement("Status")
                ' Status and Type are read without the HasValues fallback used for the other
                ' embedded records, so each inspection is expected to carry both.
                Row("InspectionStatusID") = JsonStatus("InspectionStatusID")
                Row("Status") = JsonStatus("Name")

                '   Get the data row from the Inspection Type object

                Dim JsonType As JObject = JsonElement("Type")
                Row("InspectionTypeID") = JsonType("InspectionTypeID")
                Row("Type") = JsonType("Name")

                '   Finally Add the Row to the DataTable

                DataTable.Rows.Add(Row)
            Next
        End If

        GetInspectionsForPropertiesAndStatus = DataTable

    End Function

    ''' <summary>
    ''' Posts this instance's serialized properties to the template's AddInspection endpoint, so the
    ''' new inspection takes its property, unit, tenant and other values from this object. Dates are
    ''' written without a zone suffix, as in EditInspection.
    ''' </summary>
    Public Function CreateInspectionForTemplate(RestURL As String, APIToken As String, InspectionTemplateID As Integer) As PFDataResponse
        Dim _RentManagerAPIHelper As New RentManagerAPIHelper
        Dim _PFDataResponse As New PFDataResponse
        Dim URL As String = "/InspectionTemplates/" & InspectionTemplateID.ToString() & "/AddInspection"
        Dim JSON As String
        Dim Settings As JsonSerializerSettings
        Dim _RMAPIResponse As RMAPIResponse

        Settings = New JsonSerializerSettings With {
                .DateTimeZoneHandling = DateTimeZoneHandling.Unspecified
            }
        JSON = JsonConvert.SerializeObject(Me, Settings)
        _RMAPIResponse = _RentManagerAPIHelper.PostRentManagerData(RestURL, APIToken, URL, JSON, Nothing)
        _PFDataResponse.ProcessRMAPIError(_RMAPIResponse, False)
        CreateInspectionForTemplate = _PFDataResponse

    End Function

    ''' <summary>
    ''' Sends the whole list as one JSON array in a single post, so the returned PFDataResponse
    ''' describes the batch as a whole rather than each inspection. Dates are written without a zone
    ''' suffix, as in EditInspection.
    ''' </summary>
    Public Function CreateInspections(RestURL As String, APIToken As String,
                     Inspections As List(Of Inspection)) As PFDataResponse
        Dim _RentManagerAPIHelper As New RentManagerAPIHelper
        Dim _PFDataResponse As New PFDataResponse
        Dim URL As String = "/Inspections"
        Dim JSON As String
        Dim Settings As JsonSerializerSettings
        Dim _RMAPIResponse As RMAPIResponse

        Settings = New JsonSerializerSettings With {
                .DateTimeZoneHandling = DateTimeZoneHandling.Unspecified
            }
        JSON = JsonConvert.SerializeObject(Inspections, Settings)
        _RMAPIResponse = _RentManagerAPIHelper.PostRentManagerData(RestURL, APIToken, URL, JSON, Nothing)
        _PFDataResponse.ProcessRMAPIError(_RMAPIResponse, False)
        CreateInspections = _PFDataResponse

    End Function

    ''' <summary>
    ''' Returns only the IDs of inspections whose InspectionDate falls between the two bounds. Both
    ''' ends are inclusive (ge and le).
    ''' </summary>
    Public Function GetInspectionsForDateRange(RestURL As String, APIToken As String,
                                          FromDateTime As DateTime, ToDateTime As DateTime) As System.Data.DataTable
        Dim _RentManagerAPIHelper As New RentManagerAPIHelper
        Dim _PFDataResponse As New PFDataResponse
        Dim URL As String
        Dim _RMAPIResponse As RMAPIResponse
        Dim DataTable As New System.Data.DataTable

        '   Initializations

        URL = "/Inspections" &
                "?filters=InspectionDate,ge," & FromDateTime.ToString("o") &
                ";InspectionDate,le," & ToDateTime.ToString("o")

        _RMAPIResponse = _RentManagerAPIHelper.GetRentManagerData(RestURL, APIToken, URL)
        _PFDataResponse.ProcessRMAPIError(_RMAPIResponse, False)

        With DataTable
            .Columns.Add("InspectionID", Type.GetType("System.Int32"))
        End With
        If _PFDataResponse.ReturnCode = 0 And Not String.IsNullOrEmpty(_RMAPIResponse.ReturnData) Then
            If _RMAPIResponse.ReturnData.Length > 0 Then
                Dim JsonArray As JArray = JArray.Parse(_RMAPIResponse.ReturnData)
                For Each JsonElement As JObject In JsonArray
                    Dim Row As System.Data.DataRow = DataTable.NewRow
                    Row("InspectionID") = JsonElement("InspectionID")
                    DataTable.Rows.Add(Row)
                Next
            End If
        End If

        GetInspectionsForDateRange = DataTable

    End Function

    ''' <summary>
    ''' Issues a delete for a single inspection by ID and reports the result only through the
    ''' returned PFDataResponse.
    ''' </summary>
    Public Function DeleteInspection(RestURL As String, APIToken As String,
                                    InspectionID As Integer) As PFDataResponse
        Dim _PFDataResponse As New PFDataResponse
        Dim _RentManagerAPIHelper As New RentManagerAPIHelper
        Dim URL As String
        Dim _RMAPIResponse As RMAPIResponse

        '   Initializations

        URL = "/Inspections/" & InspectionID.ToString
        _RMAPIResponse = _RentManagerAPIHelper.DeleteRentManagerData(RestURL, APIToken, URL)
        _PFDataResponse.ProcessRMAPIError(_RMAPIResponse, False)
        DeleteInspection = _PFDataResponse

    End Function

End Class
