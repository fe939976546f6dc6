' Posts a new vendor credit, with its detail lines, by serializing the VendorCredit instance as
' the request body.
Imports Newtonsoft.Json

Public Class VendorCredit
    Public Property VendorCreditID As Integer
    Public Property VendorID As Integer
    Public Property TransactionDate As Date
    Public Property CreditAmount As Decimal
    Public Property Comment As String
    Public Property Reference As String
    Public Property PropertyID As Integer
    Public Property UnitID As Integer
    Public Property VendorCreditDetails As New List(Of VendorCreditDetail)
    ''' <summary>
    ''' Serializes every public property, including VendorCreditDetails, with default JsonConvert
    ''' settings. Unlike Vendor.Create, no DateTimeZoneHandling is set for TransactionDate. Only the
    ''' PFDataResponse outcome is returned; the new ID is not read back.
    ''' </summary>
    Public Function Create(RestURL As String, APIToken As String) As PFDataResponse
        Dim RMAPI As New RentManagerAPIHelper
        Dim ResponseData As New PFDataResponse
        Dim Resource As String
        Dim JSONData As String
        Dim RMAPIResponse As RMAPIResponse
        Resource = "/VendorCredits/"
        JSONData = JsonConvert.SerializeObject(Me)
        RMAPIResponse = RMAPI.PostRentManagerData(RestURL, APIToken, Resource, JSONData, Nothing)
        ResponseData.ProcessRMAPIError(RMAPIResponse, False)
        Return ResponseData
    End Function
End Class
