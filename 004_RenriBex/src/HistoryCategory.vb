' Reads history categories from the REST API through RentManagerAPIHelper in two ways.
' GetHistoryCategory uses the helper's typed call to look up one category by ID and returns the
' PFDataResponse of HistoryCategoryForID as is. GetHistoryCategories takes the raw JSON response,
' checks it with ProcessRMAPIError, and walks it with a JArray to fill a three-column DataTable.
' Each call builds its own helper, so the methods keep no shared state.
Imports System.Net.Mime.MediaTypeNames
Imports System.Security.Cryptography.X509Certificates
Imports Alvinex.Core
Imports Microsoft.Extensions.Logging
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class HistoryCategory

    Public Sub New()

    End Sub

#Region "Gets"


    ''' <summary>
    ''' The ID goes in as a filter rather than a path segment, so the result is a list that may hold
    ''' zero or one matching category.
    ''' </summary>
    Public Function GetHistoryCategory(RestURL As String, APIToken As String, HistoryCategoryID As Integer) As PFDataResponse(Of HistoryCategoryForID)

        Dim RMAPIHelper As New RentManagerAPIHelper
        Dim RelPath As String
        Dim PFD As PFDataResponse(Of HistoryCategoryForID)

        RelPath = $"/HistoryCategories?filters=HistoryCategoryID,eq,{HistoryCategoryID}&fields=HistoryCategoryID,IsActive,Name"

        PFD = RMAPIHelper.GetRentManagerData(Of HistoryCategoryForID)(RestURL, APIToken, RelPath)

        Return PFD

    End Function

    Public Function GetHistoryCategories(RestURL As String, APIToken As String, Optional ActiveOnly As Boolean = True) As DataTable


        Dim RMAPIHelper As New RentManagerAPIHelper
        Dim PFD As New PFDataResponse
        Dim RMAPIResponse As RMAPIResponse
        Dim RelPath As String
        Dim DT As New DataTable

        '/HistoryCategory?fields=HistoryCategoryID,Name
        RelPath = "/HistoryCategory?fields=HistoryCategoryID,Name"


        ' With ActiveOnly False the filter is dropped and both active and inactive categories are
        ' returned.
        RelPath = "/HistoryCategory?fields=HistoryCategoryID,Name,IsActive" &
            If(ActiveOnly, "&filters=IsActive,eq,True", String.Empty)


        RMAPIResponse = RMAPIHelper.GetRentManagerData(RestURL, APIToken, RelPath)


        PFD.ProcessRMAPIError(RMAPIResponse, False)

        ' The columns are added before the check below, so an error or empty body still yields an
        ' empty table with these three columns.
        DT.Columns.Add("HistoryCategoryID", Type.GetType("System.Int32"))
        DT.Columns.Add("Category", Type.GetType("System.String"))
        DT.Columns.Add("IsActive", Type.GetType("System.Boolean"))

        If PFD.ReturnCode = 0 And Not String.IsNullOrEmpty(RMAPIResponse.ReturnData) Then

            ' JArray.Parse needs the body to be a JSON array, and the cast below needs each
            ' element to be an object.
            Dim jsonArray As JArray = JArray.Parse(RMAPIResponse.ReturnData)
            Dim jObj As JObject
            Dim DR As DataRow

            For Each token As JToken In jsonArray
                jObj = CType(token, JObject)

                'The json Stuff
                DR = DT.NewRow
                DR("HistoryCategoryID") = jObj("HistoryCategoryID")
                ' The JSON Name field is stored under the column name Category.
                DR("Category") = jObj("Name")
                DR("IsActive") = jObj("IsActive")

                DT.Rows.Add(DR)

            Next


        End If


        Return DT

    End Function

#End Region

#Region "Subclasses for Json"


    ''' <summary>
    ''' Public because it is the type parameter of GetHistoryCategory's public return type; its
    ''' properties match the fields that method requests.
    ''' </summary>
    Public Class HistoryCategoryForID
        Public Property HistoryCategoryID As Integer
        Public Property IsActive As Boolean
        Public Property Name As String
    End Class

#End Region


End Class

'Sample for HistoryCategory...
'{
'  "HistoryCategoryID": 2014,
'  "CreateDate": "2024-07-03T18:03:32.857",
'  "IsActive": true,
'  "DateActivated": null,
'  "DateDeactivated": null,
'  "Name": "test 5",
'  "SortOrder": 5
'}
