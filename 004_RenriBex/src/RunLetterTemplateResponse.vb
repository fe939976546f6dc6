''' <summary>
''' Pairs an entity's key and name with its letter template file links.
''' </summary>
Public Class RunLetterTemplateResponse

    Public Property EntityKeyID As Integer
    Public Property FileLinks As IList(Of RunLetterTemplateFileLink)

    Public Property EntityName As String
End Class
