' Requests the property group list from the REST API through RentManagerAPIHelper, ordered by name
' on the server. It then copies each JSON object in the reply into a row of a four-column
' DataTable.
Imports Newtonsoft.Json.Linq
Public Class PropertyGroup
    Public Function GetPropertyGroups(RestURL As String, APIToken As String) As DataTable
        Dim _RentManagerHelper As New RentManagerAPIHelper
        Dim _Response As New PFDataResponse
        Dim _APIAction As String
        Dim _RMAPIResp As RMAPIResponse
        Dim _ReturnTable As New DataTable

        _APIAction = $"/PropertyGroups?orderingOptions=Name"
        _RMAPIResp = _RentManagerHelper.GetRentManagerData(RestURL, APIToken, _APIAction)
        _Response.ProcessRMAPIError(_RMAPIResp, False)

        ' The columns are defined before the success check, so a failed call or an empty body
        ' still returns a table with these columns and zero rows.
        _ReturnTable.Columns.Add("GroupID", Type.GetType("System.Int32"))
        _ReturnTable.Columns.Add("PropertyGroupID", Type.GetType("System.Int32"))
        _ReturnTable.Columns.Add("Name", Type.GetType("System.String"))
        _ReturnTable.Columns.Add("UserID", Type.GetType("System.Int32"))

        If _Response.ReturnCode = 0 And Not String.IsNullOrEmpty(_RMAPIResp.ReturnData) Then
            ' We got something back so parse it.
            Dim _JSONResponse As JArray
            ' JArray.Parse expects the body to be a JSON array; an object or malformed text throws
            ' here rather than being reported through _Response.
            _JSONResponse = JArray.Parse(_RMAPIResp.ReturnData)
            For Each _ResponseLine As JObject In _JSONResponse
                Dim _NewRow As DataRow
                _NewRow = _ReturnTable.NewRow

                _NewRow("GroupID") = _ResponseLine("GroupID")
                _NewRow("PropertyGroupID") = _ResponseLine("PropertyGroupID")
                _NewRow("Name") = _ResponseLine("Name")
                _NewRow("UserID") = _ResponseLine("UserID")

                _ReturnTable.Rows.Add(_NewRow)
            Next
        End If

        Return _ReturnTable
    End Function

End Class
