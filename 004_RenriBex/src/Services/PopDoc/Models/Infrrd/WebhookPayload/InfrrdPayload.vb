' Top-level holder for a request id, a status string and a Document list that stays Nothing until
' set.
Imports RenriBex.Services.PopDoc.Models.Infrrd.WebhookPayload
Namespace Services.PopDoc.Models.Infrrd.WebhookPayload
Public Class InfrrdPayload
    Public Property RequestId As String
    Public Property Status As String
    Public Property Documents As List(Of Document)
End Class
End Namespace
