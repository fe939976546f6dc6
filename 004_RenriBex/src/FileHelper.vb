Imports System.Net
Imports System.IO
Imports System.Net.Mime.MediaTypeNames
Imports System.Security.Cryptography.X509Certificates
Imports Alvinex.Core
Imports Microsoft.Extensions.Logging
Imports System.Runtime.CompilerServices

Public Class FileHelper
    'Provide a ReturnCode for Success, an ErrorMessage, Exception, and Detailed Log, if needed


    Public Sub New()

    End Sub

#Region "Old Non-Use"


    ''' <summary>
    ''' Saves FileURL to LocalFilePath. When GetBytes is True the URL is also fetched by a separate
    ''' request into ReturnDataAsBytes; otherwise that stays Nothing. Only WebException is mapped
    ''' into the response; other exceptions propagate.
    ''' </summary>
    Public Function CreateLocalFileFromURL(FileURL As String, LocalFilePath As String, Optional GetBytes As Boolean = True) As PFDataResponse


        Dim Client As New WebClient
        Dim ResponseBytes() As Byte = Nothing
        Dim ReturnData As New PFDataResponse

        Try

            'Just use if need to return
            If GetBytes Then
                ResponseBytes = Client.DownloadData(FileURL)
            End If

            Client.DownloadFile(FileURL, LocalFilePath)

            'File Saved
            ReturnData.ReturnCode = 0  'Zero Means no error 
            ReturnData.ReturnDataAsBytes = ResponseBytes


        Catch ex As System.Net.WebException

            'Web Error
            ReturnData.ReturnCode = ex.HResult
            ReturnData.ErrorMessage = ex.Message
            ' Response is Nothing when no HTTP answer came back, and HttpStatus is then left
            ' unset.
            Dim WebResponse As HttpWebResponse = DirectCast(ex.Response, System.Net.HttpWebResponse)
            If WebResponse IsNot Nothing Then
                ReturnData.HttpStatus = WebResponse.StatusCode
            End If

        End Try


        Return ReturnData

    End Function


#End Region

#Region "New Function"


    ''' <summary>
    ''' Copies the content into the caller's stream at its current position. The caller owns the
    ''' stream and must rewind it before reading. Errors are reported as in CreateLocalFileFromURL.
    ''' </summary>
    Public Function GetFileAsMemoryStream(FileURL As String, ByRef outputStream As IO.Stream) As PFDataResponse


        Dim ReturnData As New PFDataResponse

        Try

            'Create the WebClient
            Using client As New WebClient()

                'This will download the bytes of the file from FileURL and 
                'Copy Them into outputStream
                Dim downloadedData As Stream = client.OpenRead(FileURL)
                downloadedData.CopyTo(outputStream)

            End Using

            'File Saved
            ReturnData.ReturnCode = 0  'Zero Means no error

        Catch ex As System.Net.WebException

            'Web Error
            ReturnData.ReturnCode = ex.HResult
            ReturnData.ErrorMessage = ex.Message
            Dim WebResponse As HttpWebResponse = DirectCast(ex.Response, System.Net.HttpWebResponse)
            If WebResponse IsNot Nothing Then
                ReturnData.HttpStatus = WebResponse.StatusCode
            End If

        End Try


        Return ReturnData

    End Function

    ''' <summary>
    ''' A file counts as in use whenever it can't be opened for exclusive read/write. Any failure
    ''' counts, so a missing path or denied access also returns True. The answer can change right
    ''' after the call.
    ''' </summary>
    Public Function IsFileInUse(FileName As String) As Boolean

        Try
            Using stream = New FileStream(FileName, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                'Nothing
            End Using
        Catch ex As Exception
            Return True
        End Try

        'Else
        Return False
    End Function

#End Region

End Class
