' Works out the local folder and PDF path for one mail's output, under year, two-digit month and
' two-digit day folders of a storage root, and creates that folder on disk. The constructor only
' records its inputs. Run does the work and returns the same instance, so calls can be chained.
Imports System.IO

Public Class SendMailOutputHelper

    Private _sendMailID As Guid = Guid.Empty
    Private _sendMailCreatedOn As Date = Date.UtcNow
    Private _fileStorageDirectoryPath As String = Nothing
    Private _workingDirectoryPath As String = Nothing
    Private _outputFileFullPath As String

    ''' <summary>
    ''' Nothing until Run has been called; both path properties are set there.
    ''' </summary>
    Public ReadOnly Property OutputFileFullPath As String
        Get
            Return _outputFileFullPath
        End Get
    End Property

    Public ReadOnly Property WorkingPath As String
        Get
            Return _workingDirectoryPath
        End Get
    End Property

    Public Sub New(sendMailID As Guid, sendMailCreatedOn As Date, fileStorageDirectoryPath As String)
        _sendMailID = sendMailID
        _sendMailCreatedOn = sendMailCreatedOn
        _fileStorageDirectoryPath = fileStorageDirectoryPath
    End Sub

    Public Function Run() As SendMailOutputHelper
        ' For month 3 and day 7 the folders are "03" and "07", which keeps the names the same
        ' width.
        _workingDirectoryPath = Path.Combine(_fileStorageDirectoryPath, _sendMailCreatedOn.Year, _sendMailCreatedOn.Month.ToString("00"), _sendMailCreatedOn.Day.ToString("00"))
        _outputFileFullPath = Path.Combine(_workingDirectoryPath, _sendMailID.ToString + ".pdf")
        ' CreateDirectory also creates any missing parent folders, so the year and month levels
        ' appear the first time they are needed.
        If Not Directory.Exists(_workingDirectoryPath) Then
            Directory.CreateDirectory(_workingDirectoryPath)
        End If
        Return Me
    End Function

End Class
