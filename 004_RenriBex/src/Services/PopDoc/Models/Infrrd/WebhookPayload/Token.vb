' Holds one piece of text with start and end indexes and start and end X/Y coordinates; ValueItem
' keeps lists of these.
Namespace Services.PopDoc.Models.Infrrd.WebhookPayload
Public Class Token
    Public Property Id As String
    Public Property EndIndex As Integer
    Public Property EndX As Double
    Public Property EndY As Double
    Public Property StartIndex As Integer
    Public Property StartX As Double
    Public Property StartY As Double
    Public Property Text As String
End Class
End Namespace
