''' <summary>
''' Carries one API call's result through the IRMAPIResponse interface: the HTTP status code, the
''' raw response body as a string, and pagination link data.
''' </summary>
Public Class RMAPIResponse
    Implements Alvinex.Core.Models.Common.IRMAPIResponse
    Public Property HttpStatus As Net.HttpStatusCode Implements Alvinex.Core.Models.Common.IRMAPIResponse.HttpStatus
    Public Property ReturnData As String Implements Alvinex.Core.Models.Common.IRMAPIResponse.ReturnData
    Public Property Pagination As Alvinex.Core.Models.RentManager.ILinkHeader Implements Alvinex.Core.Models.Common.IRMAPIResponse.Pagination

End Class
