Imports Alvinex.Core.BlobStorage
Imports Newtonsoft.Json

Public Class HistoryAttachmentFile

    Public Property FileID As Integer?
    Public Property Name As String
    Public Property Description As String
    Public Property Path As String
    ''' <summary>
    ''' This attribute comes from Newtonsoft.Json, so only that serializer skips AzureFile;
    ''' System.Text.Json does not read it.
    ''' </summary>
    <JsonIgnore()>
    Public Overloads Property AzureFile As AzureFileDefinition
    Public Property Extension As String
    Public Property Token As String
    Public Property CreateDate As Date?
    Public Property UpdateDate As Date?
    Public Property CreateUserID As Integer?
    Public Property UpdateUserID As Integer?
    Public Property DownloadURL As String
    Public Overloads Property MetaTag As String

End Class
