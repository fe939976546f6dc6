' Loads Rent Manager owner groups over the REST API into a DataTable with GroupID, OwnerGroupID,
' Name and UserID columns. The raw response goes through PFDataResponse for error handling, and
' rows are added from the JSON array only when that sets ReturnCode to zero and data came back.
Imports Newtonsoft.Json.Linq

Public Class OwnerGroup

#Region "Constructor"

    Public Sub New()

    End Sub

#End Region

    Public Function GetOwnerGroups(ByVal RestURL As String, ByVal APIToken As String) As DataTable

        Dim rmHelper As RentManagerAPIHelper = New RentManagerAPIHelper()
        Dim pfDataResponse As PFDataResponse = New PFDataResponse()
        Dim RMAPIPath As String
        Dim RestResponse As RMAPIResponse
        Dim tbOwnerGroups As DataTable = New DataTable
        Dim OwnerGroupID As Integer
        Dim OwnerGroupName As String
        Dim UserID As Integer?

        ' Asks the API to order by Name, so rows are added in that order.
        RMAPIPath = "/OwnerGroups?orderingOptions=Name"
        RestResponse = rmHelper.GetRentManagerData(RestURL, APIToken, RMAPIPath)
        pfDataResponse.ProcessRMAPIError(RestResponse, False)

        ' Columns are defined before the result check, so an error or empty response still returns
        ' an empty table with the expected schema.
        tbOwnerGroups.Columns.Add("GroupID", Type.GetType("System.Int32"))
        tbOwnerGroups.Columns.Add("OwnerGroupID", Type.GetType("System.Int32"))
        tbOwnerGroups.Columns.Add("Name", Type.GetType("System.String"))
        tbOwnerGroups.Columns.Add("UserID", Type.GetType("System.Int32"))

        If pfDataResponse.ReturnCode = 0 And Not String.IsNullOrEmpty(RestResponse.ReturnData) Then
            Dim jsonOwnerGroup As JArray = JArray.Parse(RestResponse.ReturnData)

            Dim drOwnerGroup As DataRow
            For Each jsonObject As JObject In jsonOwnerGroup
                drOwnerGroup = tbOwnerGroups.NewRow
                drOwnerGroup("GroupID") = jsonObject("GroupID")
                drOwnerGroup("OwnerGroupID") = jsonObject("OwnerGroupID")
                drOwnerGroup("Name") = jsonObject("Name")
                ' The JObject indexer gives Nothing when UserID is absent, so such rows store
                ' DBNull instead.
                drOwnerGroup("UserID") = If(jsonObject("UserID"), DBNull.Value)
                tbOwnerGroups.Rows.Add(drOwnerGroup)
            Next
        End If
        Return tbOwnerGroups
    End Function

End Class
