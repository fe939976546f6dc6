' Holds one word with its start and end indexes and bounding X/Y coordinates; Field keeps a list
' of these.
Namespace Services.PopDoc.Models.Infrrd.WebhookPayload
Public Class WordCoordinate
    Public Property Id As String
    Public Property StartX As Double
    Public Property StartY As Double
    Public Property EndX As Double
    Public Property EndY As Double
    Public Property StartIndex As Integer
    Public Property EndIndex As Integer
    Public Property Word As String
End Class
End Namespace
