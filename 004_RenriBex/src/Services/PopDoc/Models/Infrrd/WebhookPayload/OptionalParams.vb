' Carries a single Boolean flag, which is False when unset.
Namespace Services.PopDoc.Models.Infrrd.WebhookPayload
Public Class OptionalParams
    Public Property CheckerRedirect As Boolean
End Class
End Namespace
