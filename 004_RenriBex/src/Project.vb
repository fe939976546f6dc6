' Reads service-manager projects, open or closed depending on the ActiveOnly flag, from two
' sources. GetProjects queries the Rent Manager web API, lets the response object record any API
' error, and turns the JSON array it gets back into a typed DataTable. GetProjectsWithProgress
' reads the projects from a MySQL database instead, returning each one with counts of its closed
' and total issues. The two methods share no state and can be called in any order.
Imports System.Runtime.ConstrainedExecution
Imports Newtonsoft.Json.Linq
Public Class Project

    Public Function GetProjects(RestURL As String, APIToken As String, Optional ActiveOnly As Boolean = True) As PFDataResponse
        Dim RMAPIHelper As New RentManagerAPIHelper
        Dim RMAPIURL As String
        Dim RMAPIResponse As RMAPIResponse
        Dim ReturnObject As New PFDataResponse
        Dim ProjectsTable As New DataTable


        ' With ActiveOnly True, CStr(Not True) gives "False", so the filter becomes
        ' IsClosed,eq,False and only open projects are requested.
        RMAPIURL = "/ServiceManagerProjects?filters=IsClosed,eq," & CStr(Not ActiveOnly) & "&orderingOptions=Name"
        RMAPIResponse = RMAPIHelper.GetRentManagerData(RestURL, APIToken, RMAPIURL)
        ReturnObject.ProcessRMAPIError(RMAPIResponse, False)

        ' The columns are defined before the result check, but the table is attached to the
        ' response only when the return code is zero and the data is non-empty.
        ProjectsTable.Columns.Add("ServiceManagerProjectID", System.Type.GetType("System.Int32"))
        ProjectsTable.Columns.Add("Name", System.Type.GetType("System.String"))
        ProjectsTable.Columns.Add("CreateDate", System.Type.GetType("System.DateTime"))


        If ReturnObject.ReturnCode = 0 And Not String.IsNullOrEmpty(RMAPIResponse.ReturnData) Then
            Dim ResultsArray As JArray = JArray.Parse(RMAPIResponse.ReturnData)
            ' Each JSON object in the array becomes one row, copying three fields by name.
            For Each ProjectResult As JObject In ResultsArray
                Dim ProjectRow As DataRow = ProjectsTable.NewRow
                ProjectRow("ServiceManagerProjectID") = ProjectResult("ServiceManagerProjectID")
                ProjectRow("Name") = ProjectResult("Name")
                ProjectRow("CreateDate") = ProjectResult("CreateDate")
                ProjectsTable.Rows.Add(ProjectRow)
            Next
            ReturnObject.ReturnDataAsDataTable = ProjectsTable
        End If
        Return ReturnObject
    End Function

    Public Function GetProjectsWithProgress(ConnectionString As String, Optional ActiveOnly As Boolean = True) As DataTable
        Dim IxbeTixDB As New MySQLHelper
        Dim sqlText As String
        Dim PFDataReturn As DataTable
        ' Two correlated subqueries count, per project, its closed issues (CompleteWO) and all its
        ' issues (TotalWO); the closed flag is written as the literal True or False, which MySQL
        ' reads as 1 or 0.
        sqlText = "Select P.ServiceManagerProjectID, P.Name, P.CreateDate, " _
            & "(SELECT COUNT(*) From servicemanagerissues I " _
            & "Where I.ServiceManagerProjectID = P.ServiceManagerProjectID And I.IsClosed = 1) AS CompleteWO, " _
            & " (SELECT COUNT(*) From servicemanagerissues I " _
            & "Where I.ServiceManagerProjectID = P.ServiceManagerProjectID) As TotalWO " _
            & "From servicemanagerprojects P " _
            & "Where P.IsClosed = " & CStr(Not ActiveOnly) _
            & " Order By P.Name "
        PFDataReturn = IxbeTixDB.GetDataTable(ConnectionString, sqlText)
        Return PFDataReturn
    End Function

End Class
