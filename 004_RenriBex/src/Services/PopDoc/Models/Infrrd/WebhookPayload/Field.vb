' Holds one extracted item: its position, confidence, correction details and, for table content,
' Header, Value and nested-string lists. It has no behavior of its own.
Imports RenriBex.Services.PopDoc.Models.Infrrd.WebhookPayload
Namespace Services.PopDoc.Models.Infrrd.WebhookPayload
Public Class Field
    Public Property Id As String
    Public Property Name As String
    Public Property Type As String
    Public Property StartIndex As Integer
    Public Property EndIndex As Integer
    Public Property Confidence As Double
    Public Property PageNumber As Integer
    ''' <summary>
    ''' The list stays Nothing until assigned, because no list is created here, so callers must
    ''' check for Nothing before iterating.
    ''' </summary>
    Public Property WordCoordinates As List(Of WordCoordinate)
    Public Property Value As String
    Public Property Question As String
    Public Property ExtractedUsing As String
    Public Property AlternateCandidates As List(Of Object)
    Public Property Order As Integer
    Public Property CorrectedBy As String
    Public Property CorrectedUserName As String
    Public Property CorrectedUserEmail As String
    Public Property CorrectedOn As String
    ''' <summary>
    ''' Nullable, so an absent flag stays Nothing instead of becoming False; Confidence, by
    ''' contrast, defaults to 0.
    ''' </summary>
    Public Property IsCorrected As Boolean?
    Public Property ExtractedConfidence As Double?
    Public Property Headers As List(Of Header)
    Public Property Values As List(Of Value)
    Public Property FormattedValues As List(Of List(Of String))
End Class
End Namespace
