''' <summary>
''' Plain property bag for an API error: numeric code, developer and user messages, an info link,
''' exception text and a message.
''' </summary>
Public Class RMAPIError
    Public Property ErrorCode As Integer
    Public Property DeveloperMessage As String
    Public Property UserMessage As String
    Public Property MoreInfoUri As String
    Public Property Exception As String
    Public Property Message As String
End Class
