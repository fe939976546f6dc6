''' <summary>
''' Plain data holder for a stored file's identity, naming, storage path and download token or URL.
''' </summary>
Public Class Attachment
    Public Property FileID As Integer
    Public Property Name As String
    Public Property Description As String
    Public Property IsDepotUsed As Boolean
    Public Property Path As String
    Public Property Extension As String
    Public Property Token As String
    Public Property [DownloadURL] As String
End Class
