''' <summary>
''' Holds a file's URI, name, full path and page count. The string overload leaves the URI Nothing
''' for null or empty text; otherwise it parses the URI and delegates to the Uri overload.
''' </summary>
Public Class FileDefinition
    Sub New()
    End Sub

    Sub New(Optional uri As Uri = Nothing, Optional fileName As String = Nothing, Optional fullPath As String = Nothing)
        Me.Uri = uri
        Me.FileName = fileName
        Me.FullPath = fullPath
    End Sub

    Sub New(Optional uri As String = Nothing, Optional fileName As String = Nothing, Optional fullPath As String = Nothing)
        Me.New(If(String.IsNullOrEmpty(uri), Nothing, New Uri(uri)), fileName, fullPath)
    End Sub

    Public Property Uri As Uri
    Public Property FileName As String
    Public Property FullPath As String
    Public Property PageCount As Integer
End Class
