Imports System.IO
Imports Alvinex.Core
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports iText.Kernel.Pdf
Imports iText.Layout
Imports iText.Layout.Element
Imports Microsoft.Extensions.Logging
Imports Microsoft.Extensions.Logging.Abstractions
Imports RestSharp
Imports System.Collections.Concurrent
Imports System.Net

Namespace C2MERR

    ''' <summary>
    ''' Holds project fields returned by the provider, and fetches return receipts for single jobs
    ''' or batches of jobs.
    ''' </summary>
    Public Class ElectronicReturnReceipt

        Public Property id As Integer
        Public Property name As String
        Public Property updated As Date
        Public Property jobsInProject As Integer

        ''' <summary>
        ''' Gets the Electronic Return Receipt.
        ''' </summary>
        ''' <param name="OuterWebClient"></param>
        ''' <param name="UseMockPdf">Only used for debugging/testing.</param>
        ''' <returns>A URI pointing to the file location on the server. (Not an URL)</returns>
        ''' <remarks></remarks>
        Public Function GetReturnReceipt(
            ByVal RestURL As String,
            ByVal AuthInfo As String,
            ByVal C2MJobID As Integer,
            ByVal fileStorageDirectoryPath As String,
            Optional UseMockPdf As Boolean = False, Optional ByRef OuterWebClient As System.Net.WebClient = Nothing,
            Optional logger As ILogger = Nothing
        ) As PFResult(Of Uri)

            Dim result As New PFResult(Of Uri)
            ' A GUID file name keeps concurrent calls that share one storage directory from
            ' overwriting each other's download.
            Dim zipFileName As String = System.Guid.NewGuid.ToString & ".zip"
            Dim zipFile As String = Path.Combine(fileStorageDirectoryPath, zipFileName)

            ' Substituting NullLogger lets the catch block log without checking for null.
            logger = If(logger, NullLogger.Instance)

            Try
                ' The directory must exist before the download and the extraction write into it.
                If Not System.IO.Directory.Exists(fileStorageDirectoryPath) Then
                    System.IO.Directory.CreateDirectory(fileStorageDirectoryPath)
                End If

                If Not UseMockPdf Then
                    Dim c2mHelper As New Click2MailAPIHelper
                    Dim uri As String = "/jobs/" & C2MJobID.ToString & "/returnReceipt"
                    ' OuterWebClient lets GetReturnReceipts reuse pooled clients across calls.
                    Dim resp = c2mHelper.CreateLocalFileFromClick2MailGetRequest(RestURL, AuthInfo, uri, zipFile, OuterWebClient, Nothing)
                    ' 0 means the zip was downloaded. 5 is reported as "not available". Any other
                    ' code passes the helper's ErrorMessage through.
                    If resp.ReturnCode = 0 Then
                        'Unzip the file
                        'Create the local file(s) on the server within the fileStorageDirectory, and assing the path to the result.
                        Using zf As ZipFile = New ZipFile(zipFile)
                            ' Every file entry is extracted, but Value is overwritten on each one,
                            ' so an archive with several files yields only the path of the last
                            ' one written.
                            For Each entry As ZipEntry In zf
                                If entry.IsFile Then
                                    Dim strm = zf.GetInputStream(entry)
                                    Using reader As New StreamReader(strm)
                                        '\--The entry.Name returns a relative path as it is stored in the zip archive.
                                        '\--this could potentially get us into trouble if different versions of the zip-file 
                                        '\--contain different folder structures, etc.
                                        '\--instead, we grab the filename from the path and store it in the outputDirectory (also set to the fileStorageDirectory outer param)
                                        Dim filename As String = entry.Name
                                        ' Folder paths are flattened to the bare file name. Two
                                        ' entries with the same name in different folders end up
                                        ' at one target, and File.Create truncates whatever was
                                        ' there before.
                                        If filename.Contains("/") Then filename = Path.GetFileName(filename)
                                        Dim fileTarget As String = Path.Combine(fileStorageDirectoryPath, filename)

                                        Dim buffer As Byte() = New Byte(4096) {}

                                        Using fstrm As FileStream = File.Create(fileTarget)
                                            StreamUtils.Copy(strm, fstrm, buffer)
                                        End Using

                                        result.IsSuccess = True
                                        ' New Uri needs an absolute path. A relative
                                        ' fileStorageDirectoryPath makes this throw, and the catch
                                        ' below turns that into a failed result.
                                        result.Value = New Uri(fileTarget)

                                    End Using
                                End If
                            Next
                        End Using

                    Else
                        If resp.ReturnCode = 5 Then
                            result.Message = $"Electronic Return Receipt is not available for (JobID #{C2MJobID})"
                        Else
                            result.Message = resp.ErrorMessage
                        End If
                    End If

                Else
                    '\--Create a mock file for testing purposes.
                    Dim mockFileName As String = C2MJobID & ".pdf"
                    ' The mock file is named by job ID, so repeated mock calls for one job
                    ' overwrite the same file. This branch never contacts the provider.
                    Dim outFile As String = Path.Combine(fileStorageDirectoryPath, mockFileName)
                    CreateMockPdf(C2MJobID, outFile)
                    result.IsSuccess = True
                    result.Value = New Uri(outFile)
                End If
            Catch e As Exception
                ' Errors are returned in Message instead of being thrown. If the failure occurs
                ' after an entry was extracted, IsSuccess may already be True alongside the
                ' message.
                result.Message = e.Message
                logger.LogError(e, $"Exception occurred getting return receipt for JobID #{C2MJobID}.")
            End Try

            Return result

        End Function

        ''' <summary>
        ''' Fetches receipts for many jobs at once, keyed by job ID. Each job gets its own PFResult,
        ''' whether it succeeded or failed.
        ''' </summary>
        Public Function GetReturnReceipts(
            ByVal RestURL As String, ByVal AuthInfo As String,
            ByVal C2MJobIDs As IList(Of Integer), ByVal fileStorageDirectoryPath As String,
            Optional UseMockPdf As Boolean = False, Optional logger As ILogger = Nothing
        ) As IDictionary(Of Integer, PFResult(Of System.Uri))

            ' Concurrent because the parallel workers add entries simultaneously.
            Dim results As New ConcurrentDictionary(Of Integer, PFResult(Of System.Uri))

            '\--Because pooling won't work if we just create a webclient every time we want one.
            Dim poolClient = New ObjectPool(Of WebClient)(Function() New WebClient)

            ' At most five downloads run at once, which also caps the number of pooled WebClients
            ' in use at five.
            Parallel.ForEach(C2MJobIDs, New ParallelOptions With {.MaxDegreeOfParallelism = 5}, Sub(C2MJobID)
                                                                                                    '\--Get one from the pool, but the pool returns a new instance if it's empty.
                                                                                                    Dim webClient = poolClient.GetObject()
                                                                                                    Dim tmpResult = Me.GetReturnReceipt(RestURL, AuthInfo, C2MJobID, fileStorageDirectoryPath, UseMockPdf, webClient, logger)
                                                                                                    ' If a job ID appears twice, both downloads still
                                                                                                    ' run, but TryAdd keeps only the first result
                                                                                                    ' stored.
                                                                                                    results.TryAdd(C2MJobID, tmpResult)
                                                                                                    '\--Put it back for later use.
                                                                                                    poolClient.PutObject(webClient)
                                                                                                End Sub)

            Return results
        End Function

        ''' <summary>
        ''' Writes a one-line PDF. doc.Close also closes the PdfDocument and writer; without it the
        ''' file is left incomplete.
        ''' </summary>
        Private Sub CreateMockPdf(C2MJobID As Integer, outFile As String)
            Dim pdfWriter As New PdfWriter(outFile)
            Dim pdfDocument = New PdfDocument(pdfWriter)
            Dim doc As New Document(pdfDocument)
            doc.Add(New Paragraph($"Mock E.R.R. for JobID #{C2MJobID}."))
            doc.Close()
        End Sub


    End Class

End Namespace
