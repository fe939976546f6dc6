''' <summary>
''' ReturnData is the raw JSON body, and the callers here parse it as an array.
''' </summary>
Public Class RMAPIResponse
    Public Property HttpStatus As Net.HttpStatusCode
    Public Property ReturnData As String
    Public Property Pagination As RenriBex.LinkHeader

End Class
