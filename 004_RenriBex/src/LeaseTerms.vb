' Fetches lease term records from the Rent Manager API and returns them as a DataTable sorted by
' lease term name. The JSON response is read only when the API call reports success and returns
' data. The table's columns are defined before that check, so a failed or empty call still returns
' a table with the full schema and no rows.
Imports Newtonsoft.Json.Linq

Public Class LeaseTerms

    Function GetLeaseTerms(ByVal RestURL As String, ByVal APIToken As String) As DataTable

        Dim RMHelper As New RentManagerAPIHelper
        Dim PF As New PFDataResponse
        Dim ObjectListURL As String
        Dim RMResponse As RMAPIResponse
        Dim LeaseTerms As New DataTable

        ObjectListURL = "/LeaseTerms?fields=Duration,IsConsiderAsRenewal,IsMonthToMonth,LeaseTerm,LeaseTermID,TimeInterval"
        ' The query string limits the response to the six fields that the columns below map one to
        ' one.
        RMResponse = RMHelper.GetRentManagerData(RestURL, APIToken, ObjectListURL)
        PF.ProcessRMAPIError(RMResponse, False)

        LeaseTerms.Columns.Add("LeaseTermID", Type.GetType("System.Int32"))
        LeaseTerms.Columns.Add("LeaseTerm", Type.GetType("System.String"))
        LeaseTerms.Columns.Add("Duration", Type.GetType("System.Int32"))
        LeaseTerms.Columns.Add("TimeInterval", Type.GetType("System.String"))
        LeaseTerms.Columns.Add("IsMonthToMonth", Type.GetType("System.Boolean"))
        LeaseTerms.Columns.Add("IsConsiderAsRenewal", Type.GetType("System.Boolean"))

        ' Each element of the JSON array must be an object. Its values are assigned to the typed
        ' columns and converted to each column's type.
        If PF.ReturnCode = 0 And Not String.IsNullOrEmpty(RMResponse.ReturnData) Then
            Dim Response As JObject
            Dim dataArray As JArray = JArray.Parse(RMResponse.ReturnData)
            For Each Response In dataArray
                Dim Row As DataRow = LeaseTerms.NewRow
                Row("LeaseTermID") = Response("LeaseTermID")
                Row("LeaseTerm") = Response("LeaseTerm")
                Row("Duration") = Response("Duration")
                Row("TimeInterval") = Response("TimeInterval")
                Row("IsMonthToMonth") = Response("IsMonthToMonth")
                Row("IsConsiderAsRenewal") = Response("IsConsiderAsRenewal")
                LeaseTerms.Rows.Add(Row)
            Next
        End If

        ' Sorting through a DataView and calling ToTable produces a new table with rows physically
        ' ordered by LeaseTerm, rather than only a sorted view over the original.
        Dim DataView As New DataView(LeaseTerms) With
        {
            .Sort = "LeaseTerm"
        }
        Return DataView.ToTable()

    End Function

End Class
