' Creates and lists Click2Mail projects over the REST API. The same class is also the item type
' deserialized from the projects list response. Creation posts form data and returns the processed
' PFDataResponse. Listing builds optional paging parameters, deserializes the XML into projects,
' and copies each project into a typed DataTable.
Imports System
Imports System.Web
Imports System.Collections.Specialized
Imports Microsoft.VisualBasic.CallType
Imports System.Net.Http.Formatting
Namespace C2MProject
Public Class project
    Public Property id As Integer
    Public Property name As String
    Public Property updated As Date
    Public Property jobsInProject As Integer

    ''' <summary>
    ''' Sends ProjectName as the "projectName" form field to "/projects" and returns the
    ''' PFDataResponse for the caller to inspect.
    ''' </summary>
    Public Function CreateProject(ByVal RestURL As String, ByVal AuthInfo As String, ByVal ProjectName As String) As PFDataResponse
        Dim pffh As New PFDataResponse
        Dim rmapir As RMAPIResponse
        Dim pc As New NameValueCollection
        pc.Add("projectName", ProjectName)

        Dim cm2mh As New Click2MailAPIHelper
        rmapir = cm2mh.PostClick2MailFormData(RestURL, AuthInfo, "/projects", pc)
        pffh.ProcessC2MAPIError(rmapir)
        Return pffh
    End Function

    ''' <summary>
    ''' NumberOfProjects defaults to -1, meaning no paging parameters are sent at all.
    ''' </summary>
    Public Function GetProjects(ByVal RestURL As String, ByVal AuthInfo As String, Optional ByVal NumberOfProjects As Integer = -1, Optional ByVal OffSet As Integer = 0) As DataTable
        Dim pffh As New PFDataResponse
        Dim rmapir As RMAPIResponse
        Dim RequestParameters As String = String.Empty
        If (NumberOfProjects > 0) Then
            RequestParameters = "?numberOfProjects=" & NumberOfProjects.ToString
            ' Offset is only appended inside the count branch; for example (10, 20) gives
            ' "?numberOfProjects=10&offset=20", while (-1, 20) sends no query string.
            If (OffSet > 0) Then
                RequestParameters = RequestParameters & "&offset=" & OffSet.ToString
            End If
        End If
        Dim cm2mh As New Click2MailAPIHelper
        rmapir = cm2mh.GetClick2MailData(RestURL, AuthInfo, "/projects" & RequestParameters)
        pffh.ProcessC2MAPIError(rmapir)
        Dim dt As New DataTable
        ' Unlike the tracking table, these columns are typed, so the Updated and count values are
        ' stored as DateTime and Int32.
        dt.Columns.Add("ProjectID", Type.GetType("System.Int32"))
        dt.Columns.Add("ProjectName", Type.GetType("System.String"))
        dt.Columns.Add("Updated", Type.GetType("System.DateTime"))
        dt.Columns.Add("JobsInProject", Type.GetType("System.Int32"))
        Dim tr As DataRow

        ' The row-building branch is gated on Click2MailStatus, not ReturnCode, plus a non-empty
        ' XML payload; otherwise an empty four-column table is returned.
        If (pffh.Click2MailStatus = 0 And Not String.IsNullOrEmpty(pffh.ReturnDataAsXML) = True) Then
            Dim xh As New XMLHelper
            Dim clm As New projects
            clm = xh.Deserialize(Of projects)(pffh.ReturnDataAsXML)
            For Each clj As project In clm.projectList
                tr = dt.NewRow()
                tr.Item("ProjectID") = clj.id
                tr.Item("ProjectName") = clj.name
                tr.Item("Updated") = clj.updated
                tr.Item("JobsInProject") = clj.jobsInProject
                dt.Rows.Add(tr)
            Next

        End If
        Return dt
    End Function
    ''' <summary>
    ''' Awaits the same form post as CreateProject and processes the response the same way.
    ''' </summary>
    Public Async Function CreateProjectAsync(ByVal RestURL As String, ByVal AuthInfo As String, ByVal ProjectName As String) As Task(Of PFDataResponse)
        Dim pffh As New PFDataResponse
        Dim rmapir As RMAPIResponse
        Dim pc As New NameValueCollection
        pc.Add("projectName", ProjectName)

        Dim cm2mh As New Click2MailAPIHelper
        rmapir = Await cm2mh.PostClick2MailFormDataAsync(RestURL, AuthInfo, "/projects", pc)
        pffh.ProcessC2MAPIError(rmapir)
        Return pffh
    End Function


End Class
End Namespace
