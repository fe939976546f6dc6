' Describes one column header by id, name, data type and token type.
Namespace Services.PopDoc.Models.Infrrd.WebhookPayload
Public Class Header
    Public Property Id As String
    Public Property Name As String
    Public Property DataType As String
    Public Property TokenType As String
End Class
End Namespace
