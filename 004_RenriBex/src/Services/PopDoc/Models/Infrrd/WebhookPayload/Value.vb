' Describes one grid-shaped block: its row and column counts, page, bounding coordinates,
' correction and header flags, and nested ValueItem entries.
Namespace Services.PopDoc.Models.Infrrd.WebhookPayload
Public Class Value
    Public Property Id As String
    Public Property ExtractionFieldId As String
    Public Property FieldExtractionRawOutputId As Object
    Public Property IsCorrected As Boolean
    Public Property ColumnCount As Integer
    Public Property Confidence As Double
    Public Property EndX As Double
    Public Property EndY As Double
    Public Property IsHeaderAdded As Boolean
    Public Property IsHeaderMarked As Boolean
    Public Property PageNumber As Integer
    Public Property RowCount As Integer
    Public Property StartX As Double
    Public Property StartY As Double
    ''' <summary>
    ''' Each ValueItem also carries its own RowNumber and ColumnNumber, so the nesting and those
    ''' numbers give position separately.
    ''' </summary>
    Public Property Values As List(Of List(Of ValueItem))
    Public Property CreatedDate As Long
    Public Property LastModifiedDate As Long
    ''' <summary>
    ''' HeaderAdded and HeaderMarked are independent of IsHeaderAdded and IsHeaderMarked, and
    ''' nothing here keeps the pairs equal.
    ''' </summary>
    Public Property HeaderAdded As Boolean
    Public Property HeaderMarked As Boolean
End Class
End Namespace
