''' <summary>
''' Describes one file produced by a letter template run.
''' </summary>
Public Class RunLetterTemplateFileLink

    Public Property Token As String
    Public Property FileName As String
    Public Property URL As String
    Public Property ExportType As String

End Class
