' Produces mailing receipt files for job ids. GetCertificateOfMailing fans a list of job ids out
' over a parallel loop. Each worker borrows a WebClient from a shared pool, calls GetReturnReceipt
' and records the result under its job id. GetReturnReceipt makes sure the target directory exists
' and, in mock mode, writes a one-paragraph PDF through CreateMockPdf and returns its file Uri.
' The class is marked Obsolete with error set, so any code that references it fails to compile.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports iText.Kernel.Pdf
Imports iText.Layout
Imports iText.Layout.Element
Imports Microsoft.Extensions.Logging
Imports Microsoft.Extensions.Logging.Abstractions

Namespace C2MCoM
<Obsolete("This class was for getting C.o.M. from C2M", True)>
Public Class CertificateOfMailing

    Private _id As Integer
    Private _name As String
    Private _updated As DateTime
    Private _jobsInProject As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property
    Public Property name() As String
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property
    Public Property updated() As DateTime
        Get
            Return _updated
        End Get
        Set(ByVal Value As DateTime)
            _updated = Value
        End Set
    End Property
    Public Property jobsInProject() As Integer
        Get
            Return _jobsInProject
        End Get
        Set(ByVal Value As Integer)
            _jobsInProject = Value
        End Set
    End Property

    ''' <summary>
    ''' Exceptions inside the Try become result.Message and a log entry instead of propagating. For
    ''' example, a relative directory path makes New Uri throw, and that message is what the caller
    ''' receives. Only the mock path sets IsSuccess and Value; otherwise the result comes back as
    ''' constructed.
    ''' </summary>
    Public Function GetReturnReceipt(ByVal RestURL As String, ByVal AuthInfo As String, ByVal C2MJobID As Integer, ByVal fileStorageDirectoryPath As String, Optional UseMockPdf As Boolean = False, Optional ByRef OuterWebClient As WebClient = Nothing, Optional logger As ILogger = Nothing) As PFResult(Of Uri)
        Dim result As New PFResult(Of Uri)

        Dim tempFileName As String = $"{Guid.NewGuid()}.zip"
        Dim tempFileStorageFilePath As String = Path.Combine(fileStorageDirectoryPath, tempFileName)

        ' Substituting NullLogger lets the catch block log without checking for a missing logger.
        logger = If(logger, NullLogger.Instance)
        Try
            'Create the directory if it doesn't exist already:
            If Not Directory.Exists(fileStorageDirectoryPath) Then
                Directory.CreateDirectory(fileStorageDirectoryPath)
            End If
            If UseMockPdf Then
                'Manufacture a mock PDF for testing:
                Dim pdfName As String = $"{C2MJobID}.pdf"
                Dim pdfFilePath As String = Path.Combine(fileStorageDirectoryPath, pdfName)
                CreateMockPdf(C2MJobID, pdfFilePath)
                result.IsSuccess = True
                result.Value = New Uri(pdfFilePath)
            End If
        Catch ex As Exception
            result.Message = ex.Message
            logger.LogError(ex, $"Exception occurred getting return receipt for JobID #{C2MJobID}.")
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Runs at most five jobs at once. Results go into a ConcurrentDictionary because workers add
    ''' to it in parallel. If an id appears twice, TryAdd keeps whichever result lands first and
    ''' silently drops the other.
    ''' </summary>
    Public Function GetCertificateOfMailing(ByVal RestURL As String, ByVal AuthInfo As String, ByVal C2MJobIDs As IList(Of Integer), ByVal fileStorageDirectoryPath As String, Optional UseMockPdf As Boolean = False, Optional logger As ILogger = Nothing) As IDictionary(Of Integer, PFResult(Of Uri))
        Dim results As New ConcurrentDictionary(Of Integer, PFResult(Of Uri))
        ' The pool creates a new WebClient only when none is free, so concurrent workers reuse
        ' clients instead of creating one per job.
        Dim webClientPool As New ObjectPool(Of WebClient)(Function() New WebClient)

        Parallel.ForEach(C2MJobIDs, New ParallelOptions With {.MaxDegreeOfParallelism = 5},
                              Sub(C2MJobID)
                                  Dim currentWebClient As WebClient = webClientPool.GetObject()
                                  Dim getResult = GetReturnReceipt(RestURL, AuthInfo, C2MJobID, fileStorageDirectoryPath, UseMockPdf, currentWebClient, logger)
                                  results.TryAdd(C2MJobID, getResult)
                                  ' Returning the client after use makes it available to the next
                                  ' job.
                                  webClientPool.PutObject(currentWebClient)
                              End Sub)

        Return results
    End Function

    ''' <summary>
    ''' Writes a single-page PDF at outFile containing one line with the job id.
    ''' </summary>
    Private Sub CreateMockPdf(ByVal C2MJobID As Integer, ByVal outFile As String)
        Dim writer As New PdfWriter(outFile)
        Dim pdf As New PdfDocument(writer)
        Dim document As New Document(pdf)

        document.Add(New Paragraph($"Mock C.o.M. for JobID #{C2MJobID}."))
        ' Closing the Document also closes the PdfDocument and its writer, which finishes the file
        ' on disk; without it the PDF would be incomplete.
        document.Close()
    End Sub

End Class
End Namespace
