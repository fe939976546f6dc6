' Describes one page by its number and a string rotation, plus URL and file-path strings for its
' images.
Namespace Services.PopDoc.Models.Infrrd.WebhookPayload
Public Class Page
    Public Property Id As String
    Public Property PageNumber As Integer
    Public Property ImageUrl As String
    Public Property PageFilePath As String
    Public Property ImageFilePath As String
    Public Property Rotation As String
    Public Property OptimizedImageUrl As String
End Class
End Namespace
