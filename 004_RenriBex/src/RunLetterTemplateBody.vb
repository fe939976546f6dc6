''' <summary>
''' Request body naming a letter template, target entity IDs, ask parameters and a meta tag.
''' </summary>
Public Class RunLetterTemplateBody

    Public Property LetterTemplateID As Integer
    Public Property EntityKeyIDs As IList(Of Integer)
    Public Property AskParameters As IList(Of String)
    Public Property MetaTag As String


End Class
