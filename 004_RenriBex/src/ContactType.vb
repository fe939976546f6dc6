''' <summary>
''' Each instance holds one contact type's fields. GetContactTypes does not use those properties: it
''' queries the contact type search endpoint through RentManagerAPIHelper, optionally filtered by
''' parent type. It passes the reply to PFDataResponse.ProcessRMAPIError and copies each object of
''' the returned JSON array into a four-column DataTable.
''' </summary>
Public Class ContactType
    Property ContactTypeID As Integer
    Property Name As String
    Property Description As String
    Property ParentType As String

    Public Function GetContactTypes(ByVal RestURL As String,
                                    ByVal APIToken As String,
                                    Optional ParentType As String = "") As DataTable
        Dim RestAPI As New RentManagerAPIHelper
        Dim PFDataResponse As New PFDataResponse
        Dim EntityURL As String
        Dim APIResponse As RMAPIResponse
        Dim dt As New DataTable
        Dim dr As DataRow
        Dim ja As Newtonsoft.Json.Linq.JArray
        Dim jo As Newtonsoft.Json.Linq.JObject

        ' The columns are added before any call so the caller gets the same schema even when no
        ' rows come back.
        dt.Columns.Add("ContactTypeID", Type.GetType("System.Int32"))
        dt.Columns.Add("Name", Type.GetType("System.String"))
        dt.Columns.Add("Description", Type.GetType("System.String"))
        dt.Columns.Add("ParentType", Type.GetType("System.String"))

        ' With ParentType "Tenant" the URL is
        ' "/ContactTypes/Search?filterExpression=ParentType,eq,Tenant"; the empty default adds no
        ' filter.
        EntityURL = "/ContactTypes/Search" & If(ParentType.Length > 0, "?filterExpression=ParentType,eq," & ParentType, String.Empty)

        APIResponse = RestAPI.GetRentManagerData(RestURL, APIToken, EntityURL)
        PFDataResponse.ProcessRMAPIError(APIResponse, False)

        ' A non-zero return code or an empty body returns the table with columns but no rows.
        If PFDataResponse.ReturnCode = 0 And Not String.IsNullOrEmpty(APIResponse.ReturnData) Then
            ja = Newtonsoft.Json.Linq.JArray.Parse(APIResponse.ReturnData)

            For Each jo In ja
                dr = dt.NewRow
                dr.Item("ContactTypeID") = jo.Item("ContactTypeID")
                dr.Item("Name") = jo.Item("Name")
                dr.Item("Description") = jo.Item("Description")
                dr.Item("ParentType") = jo.Item("ParentType")
                dt.Rows.Add(dr)
            Next
        End If

        Return dt
    End Function

End Class
