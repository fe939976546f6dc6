''' <summary>
''' The instance is a credit record. EditCredit serializes the whole object and posts it to the
''' credits endpoint, where FieldsToSave names the fields to write. It returns the PFDataResponse
''' built from the API reply.
''' </summary>
Public Class Credit
    Property ID As Integer
    Property AccountID As Integer
    Property UnitID As Integer
    Property PropertyID As Integer
    Property ChargeTypeID As Integer
    Property Amount As Decimal
    Property Comment As String
    Property TransactionDate As Date

    Public Function EditCredit(ByVal RestURL As String, ByVal APIToken As String, ByVal FieldsToSave As String) As PFDataResponse
        Dim PFDataResponse As New PFDataResponse
        Dim RestAPI As New RentManagerAPIHelper
        Dim APIResponse As RMAPIResponse
        Dim Credit As String
        Dim EntityURL As String
        ' Unspecified zone handling writes TransactionDate without converting it to UTC or local
        ' time.
        Dim jsonSerializerSettings As New Newtonsoft.Json.JsonSerializerSettings With {.DateTimeZoneHandling = Newtonsoft.Json.DateTimeZoneHandling.Unspecified}

        Credit = Newtonsoft.Json.JsonConvert.SerializeObject(Me, jsonSerializerSettings)

        EntityURL = "/Credits?fields=" & FieldsToSave
        APIResponse = RestAPI.PostRentManagerData(RestURL, APIToken, EntityURL, Credit, Nothing)
        PFDataResponse.ProcessRMAPIError(APIResponse, False)

        EditCredit = PFDataResponse

    End Function
End Class
