' Keeps one attachment in its own GUID-named directory under a storage root, with a lower-cased
' source subfolder for non-default sources. The constructor fixes that working directory and every
' other method starts from it: CreateAttachmentMeta writes meta.json, GetAttachmentMeta reads it
' back, GetAttachmentFilePath resolves the stored FileName to a file URI, CopyTo clones the
' directory under a new GUID, and CleanupAttachment deletes it.
Imports System.IO
Imports Alvinex.Core.Models.MailFuze
Imports Alvinex.Core.Services.Common
Imports Newtonsoft.Json

''' <summary>
''' Marked obsolete with the error flag set, so any reference to this class fails to compile.
''' </summary>
<Obsolete("Use AzureAttachmentHelper, even if you are using local storage.", True)>
Public Class AttachmentHelper
    Private _attachmentGuid As Guid = Guid.Empty
    Private _fileStorageDirectoryPath As String = Nothing
    ''' <summary>
    ''' Set only by the constructor; every path below is built from it.
    ''' </summary>
    Private _workingDirectoryPath As String = Nothing

    Public Sub New(storage As AttachmentHelperFileSource, fileStorageDirectoryPath As String, attachmentGuid As Guid)
        _fileStorageDirectoryPath = fileStorageDirectoryPath
        _attachmentGuid = attachmentGuid

        ' Default puts the GUID folder straight under the root; any other source inserts a folder
        ' named after the enum value in lower case, giving root/<source>/<guid>.
        If storage = AttachmentHelperFileSource.Default Then
            _workingDirectoryPath = Path.Combine(_fileStorageDirectoryPath, _attachmentGuid.ToString())
        Else
            _workingDirectoryPath =
                Path.Combine(_fileStorageDirectoryPath, storage.ToString().ToLower(), _attachmentGuid.ToString())
        End If
    End Sub

    Public Function CreateAttachmentMeta(fileName As String, length As Long, contentType As String) As AttachmentMeta
        Dim fileGuid As Guid = Guid.NewGuid()
        ' FileName keeps the text after the last dot, so "a.b.pdf" becomes "<guid>.pdf", while
        ' "README" gives "<guid>.README" even though FileType is then empty.
        Dim attachmentMeta = New AttachmentMeta() With {
            .FileGuid = fileGuid,
            .FileNameWithoutExtension = Path.GetFileNameWithoutExtension(fileName),
            .FileType = Path.GetExtension(fileName).Replace(".", String.Empty),
            .FileName = $"{fileGuid}.{fileName.Split(".").LastOrDefault()}",
            .FileSize = length,
            .ContentType = contentType,
            .CreatedOn = DateTime.UtcNow
        }

        Dim attachmentPath As String = Path.Combine(_workingDirectoryPath, attachmentMeta.FileName)
        Dim metaPath As String = Path.Combine(_workingDirectoryPath, "meta.json")

        ' Creating an existing directory does nothing, and meta.json is overwritten, so a second
        ' call replaces the first call's metadata; the attachment content itself is not written
        ' here.
        Directory.CreateDirectory(_workingDirectoryPath)

        Dim jsonMeta As String = JsonConvert.SerializeObject(attachmentMeta)
        File.WriteAllText(metaPath, jsonMeta)

        Return attachmentMeta
    End Function

    Public Sub CleanupAttachment()
        ' Deletes recursively and throws if the directory is already gone.
        Directory.Delete(_workingDirectoryPath, True)
    End Sub

    ''' <summary>
    ''' Returns Nothing when meta.json is missing or empty, otherwise its deserialized contents.
    ''' </summary>
    Public Function GetAttachmentMeta() As AttachmentMeta
        Dim meta As AttachmentMeta = Nothing
        Dim metaPath As String = Path.Combine(_workingDirectoryPath, "meta.json")

        If File.Exists(metaPath) Then
            Dim jsonMeta As String = File.ReadAllText(metaPath)
            If Not String.IsNullOrEmpty(jsonMeta) Then
                meta = JsonConvert.DeserializeObject(Of AttachmentMeta)(jsonMeta)
            End If
        End If

        Return meta
    End Function

    Public Function GetAttachmentFilePath(meta As AttachmentMeta) As Uri
        Dim attachmentPath As Uri = Nothing

        If meta IsNot Nothing Then
            Dim filePath As String = Path.Combine(_workingDirectoryPath, meta.FileName)
            ' Uri requires an absolute path here, so a relative storage root would throw; the
            ' result is a file URI.
            attachmentPath = New Uri(filePath)
        End If

        Return attachmentPath
    End Function

    Public Function GetAttachmentFilePath() As Uri
        Dim meta As AttachmentMeta = GetAttachmentMeta()

        Return GetAttachmentFilePath(meta)
    End Function

    Public Function GetAttachmentGuid() As Guid
        Return _attachmentGuid
    End Function

    Public Function CopyTo(storage As AttachmentHelperFileSource, Optional ByVal sendMailTransactionId As Guid? = Nothing) _
        As AttachmentHelper
        Dim sourceDirectoryPath As String = _workingDirectoryPath
        Dim attachmentHelper As AttachmentHelper
        Dim guid As Guid = Guid.NewGuid()
        Dim newWorkingDirectoryPath As String
        ' The copy gets a new GUID: Default copies go under root/temp/<transaction id>/<guid>,
        ' other sources under root/<source>/<guid>, leaving the original untouched.
        If storage = AttachmentHelperFileSource.Default Then
            newWorkingDirectoryPath = Path.Combine(_fileStorageDirectoryPath, "temp", sendMailTransactionId.ToString(),
                                                   guid.ToString())
        Else
            newWorkingDirectoryPath =
                Path.Combine(_fileStorageDirectoryPath, storage.ToString().ToLower(), guid.ToString())
        End If

        ' meta.json is copied along with the file, so the copy's FileName still resolves inside
        ' the new directory.
        Microsoft.VisualBasic.FileIO.FileSystem.CopyDirectory(sourceDirectoryPath, newWorkingDirectoryPath)
        ' The constructor appends the GUID, and for non-default sources the source folder, itself,
        ' so the root passed here makes its working directory equal the copy target.
        If storage = AttachmentHelperFileSource.Default Then
            attachmentHelper = New AttachmentHelper(storage,
                                                    Path.Combine(_fileStorageDirectoryPath, "temp",
                                                                 sendMailTransactionId.ToString()), guid)
        Else
            attachmentHelper = New AttachmentHelper(storage, _fileStorageDirectoryPath, guid)
        End If

        Return attachmentHelper
    End Function
End Class
