''' <summary>
''' Groups statement file links under a separator and a description.
''' </summary>
Public Class RunLetterStatementURLs

    Public Property Separator As String
    Public Property Description As String

    Public Property FileLinks As IList(Of RunLetterStatementFileLinks)


End Class
