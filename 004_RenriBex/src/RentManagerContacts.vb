''' <summary>
''' Looks up a tenant's contacts of one contact type through the Rent Manager REST API and returns
''' them as a two-column DataTable inside a PFDataResponse. The query asks only for ID, type and
''' name fields, and each returned first and last name pair is combined into one display string.
''' </summary>
Public Class RentManagerContacts
    Public ReadOnly Property LesseeContactTypeID As Integer = 1

    Public Function GetContactsForTenant(ByVal RestURL As String, ByVal APIToken As String, ByVal TenantID As Integer, ByVal ContactTypeID As Integer) As PFDataResponse
        Dim APIHelper As New RentManagerAPIHelper
        Dim FinalQuery As String
        Dim RMResponse As RMAPIResponse
        Dim PFResponse As New PFDataResponse()
        Dim ReturnTable As New DataTable

        ' Filters are semicolon-separated field,operator,value triples; e.g. TenantID 42 and type
        ' 1 give ParentID,eq,42;ContactTypeID,eq,1.
        FinalQuery = "/Contacts?filters=ParentID,eq," & TenantID.ToString() & ";ContactTypeID,eq," & ContactTypeID.ToString() & "&fields=ContactID,ContactTypeID,FirstName,LastName"

        RMResponse = APIHelper.GetRentManagerData(RestURL, APIToken, FinalQuery)

        PFResponse.ProcessRMAPIError(RMResponse, False)

        ReturnTable.Columns.Add("ContactID", Type.GetType("System.Int32"))
        ReturnTable.Columns.Add("ContactFullName", Type.GetType("System.String"))

        If PFResponse.ReturnCode = 0 And Not String.IsNullOrEmpty(RMResponse.ReturnData) Then
            Dim ResultArray As Newtonsoft.Json.Linq.JArray
            Dim ResultRow As Newtonsoft.Json.Linq.JToken
            Dim NewDataRow As DataRow


            ResultArray = Newtonsoft.Json.Linq.JArray.Parse(RMResponse.ReturnData)

            For Each ResultRow In ResultArray
                NewDataRow = ReturnTable.NewRow()
                NewDataRow("ContactID") = ResultRow("ContactID")
                NewDataRow("ContactFullName") = FullNameFormatter.Default(ResultRow("FirstName").ToString(), ResultRow("LastName").ToString())
                ReturnTable.Rows.Add(NewDataRow)
                ' The table is attached inside the loop, so when the call fails or returns an
                ' empty array ReturnDataAsDataTable is not set here and the caller gets no table.
                PFResponse.ReturnDataAsDataTable = ReturnTable
            Next
        End If

        Return PFResponse

    End Function
End Class
