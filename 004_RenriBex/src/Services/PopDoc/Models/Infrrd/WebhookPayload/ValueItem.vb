' Holds one entry of a Value grid: its text, confidence, row, column and table index, bounding
' coordinates, header and deletion flags, and tokens.
Imports RenriBex.Services.PopDoc.Models.Infrrd.WebhookPayload
Namespace Services.PopDoc.Models.Infrrd.WebhookPayload
Public Class ValueItem
    Public Property Id As String
    Public Property Confidence As Double
    Public Property ColumnNumber As Integer
    Public Property EndX As Double
    Public Property EndY As Double
    Public Property HeaderId As String
    Public Property IsDeleted As Boolean
    Public Property IsHeader As Boolean
    Public Property PageTableIndex As Integer
    Public Property RowNumber As Integer
    Public Property StartX As Double
    Public Property StartY As Double
    ''' <summary>
    ''' Typed as IList rather than List, so any IList implementation can be assigned; it is Nothing
    ''' until set.
    ''' </summary>
    Public Property Tokens As IList(Of Token)
    Public Property Value As String
End Class
End Namespace
