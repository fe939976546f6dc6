' Wraps text in a paragraph inside a new cell, adds the cell to the given table and returns it; a
' FontSize of -1 keeps the default font size.
Option Strict On
Option Explicit On
Public Class ITextHelper

    Public Sub New()

    End Sub
    Public Function AddCellToTable(ByRef Table As iText.Layout.Element.Table, CellText As String, Optional FontSize As Single = -1) As iText.Layout.Element.Cell

        Dim NewCell As New iText.Layout.Element.Cell
        Dim NewP As New iText.Layout.Element.Paragraph(CellText)
        If FontSize <> -1 Then
            NewP.SetFontSize(FontSize)
        End If
        NewCell.Add(NewP)
        Table.AddCell(NewCell)
        Return NewCell

    End Function

End Class
