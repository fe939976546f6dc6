''' <summary>
''' Gives one entity's key and name with a single file name and URL.
''' </summary>
Public Class RunLetterUniversalResponse

    Public Property EntityKeyID As Integer
    Public Property EntityName As String
    Public Property URL As String
    Public Property FileName As String

End Class
