''' <summary>
''' Describes a tracked asset (identifiers, service dates, financial and leasing flags) and can post
''' itself to the Rent Manager API. Create serializes the current instance to JSON and sends it to
''' the assets endpoint. The outcome of that call comes back as a PFDataResponse.
''' </summary>
Public Class Asset
    Public Property AssetID As Integer
    Public Property AssetTypeID As Integer
    Public Property AssetTag As String
    Public Property ModelNumber As String
    Public Property SerialNumber As String
    Public Property PurchaseDate As Date
    Public Property ServiceStartDate As Date
    Public Property ServiceEndDate As Date
    Public Property FinancialPropertyID As Integer
    Public Property IsTrackingFinancials As Boolean
    Public Property IsAllowLeasing As Boolean
    Public Property IsActive As Boolean

#Region "RM API Required"
    ''' <summary>
    ''' Builds the endpoint from the Boolean's text form, so the default gives
    ''' "/Assets/?SaveOptions=ByPassUniqueAssetNameCheck,False". No logger is passed to the helper.
    ''' The returned PFDataResponse is whatever ProcessRMAPIError derives from the API response.
    ''' </summary>
    Public Function Create(RestURL As String, APIToken As String, Optional ByVal ByPassUniqueAssetNameCheck As Boolean = False) As PFDataResponse
        Dim classHelper As New RentManagerAPIHelper
        Dim classDataResponse As New PFDataResponse
        Dim response As RMAPIResponse
        Dim endPoint As String = "/Assets/?SaveOptions=ByPassUniqueAssetNameCheck," & ByPassUniqueAssetNameCheck.ToString
        Dim json As String
        json = Newtonsoft.Json.JsonConvert.SerializeObject(Me)
        response = classHelper.PostRentManagerData(RestURL, APIToken, endPoint, json, Nothing)
        classDataResponse.ProcessRMAPIError(response, False)
        Return classDataResponse
    End Function
#End Region
End Class
