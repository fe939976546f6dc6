' Combines the PDF blobs of a recipient-keyed result set into one PDF blob and records each
' source's page count, reading every input through the blob service and writing the merged output
' to a target container. MergePdfFilesAndSetPageCount streams each successful input, in the
' dictionary's sorted key order, into one iText merger. The merger writes to a memory stream or a
' temporary file, can pad odd-length documents with a blank page, and then uploads the result.
' SetPageCount downloads the same kind of input only to count pages. Both return a new dictionary
' of per-recipient results without changing the input, and leave out entries that were already
' failures.
Imports Alvinex.Core.BlobStorage
Imports Alvinex.Core.Models.Common
Imports iText.Kernel.Pdf
Imports System.IO
Imports iText.Kernel.Utils
Imports Alvinex.Core.Extensions
Imports iText.Kernel.Geom
Imports iText.Layout
Imports iText.Layout.Properties

''' <summary>
''' Controls padding between merged documents: EnsureEvenPageCount adds a blank page after an
''' odd-length document that is not the last, and UseBlankPageWatermark prints a centred notice on
''' that added page.
''' </summary>
Public Class EnsureEvenPageCountOptions
    Public EnsureEvenPageCount As Boolean
    Public UseBlankPageWatermark As Boolean
End Class
Public Class AzurePdfMergeHelper(Of TLetterRecipient As LetterRecipientBase)

    Private ReadOnly _blobService As IBlobService
    Private ReadOnly _targetContainer As String

    Public Sub New(blobService As IBlobService, targetContainer As String)
        _blobService = blobService
        _targetContainer = targetContainer
    End Sub

    ''' <summary>
    ''' Returns success when at least one input was merged and no exception occurred. On an
    ''' exception the message is copied into the result, and the partly filled dictionary is still
    ''' returned. Passing no pageCountOptions means no padding.
    ''' </summary>
    Public Async Function MergePdfFilesAndSetPageCount(Of K As {CorePFResult(Of AzureFileDefinition), New})(inputFilesResults As SortedDictionary(Of TLetterRecipient, K), outputFile As String, Optional tempFileMergePath As String = Nothing, Optional pageCountOptions As EnsureEvenPageCountOptions = Nothing) As Task(Of CorePFResult(Of SortedDictionary(Of TLetterRecipient, K)))
        If pageCountOptions Is Nothing Then
            pageCountOptions = New EnsureEvenPageCountOptions
        End If

        Dim result = New CorePFResult(Of SortedDictionary(Of TLetterRecipient, K))
        Dim mergedPdfResult As Boolean = False
        Dim bufferSortedDictionary = New SortedDictionary(Of TLetterRecipient, K)
        ' Used for the upload only when no input is downloaded; each downloaded blob's content
        ' type overwrites it, so the last one wins.
        Dim contentType As String = "application/pdf"
        ' A null or empty temp path merges in memory; otherwise the output is built in that file,
        ' which FileMode.Create overwrites and FileShare.None locks while merging.
        Dim useMemory As Boolean = String.IsNullOrEmpty(tempFileMergePath)
        Dim validTempFilePath As String = If(useMemory, Nothing, tempFileMergePath)

        Try

            Using stream As Stream = If(Not useMemory, New FileStream(validTempFilePath, FileMode.Create, FileAccess.ReadWrite, FileShare.None), New MemoryStream())
                Using destinationPdfWriter As New PdfWriter(stream)
                    Using destinationDocument As New PdfDocument(destinationPdfWriter)
                        ' Keeps the stream open when the document is closed below, so it can still
                        ' be rewound and uploaded.
                        destinationPdfWriter.SetCloseStream(False)
                        ' Smart mode lets iText reuse identical resources across the merged
                        ' documents, which keeps the output smaller.
                        destinationPdfWriter.SetSmartMode(True)

                        Dim merger As New PdfMerger(destinationDocument)

                        ' Detailed gives each entry an IsLast flag, used to skip padding after the
                        ' final document. Entries whose result is already a failure are skipped
                        ' and are absent from the returned dictionary.
                        For Each item In inputFilesResults.Detailed
                            Dim fileDto = item.Value

                            If fileDto.Value.IsSuccess Then
                                Dim response = Await _blobService.DownloadAsync(New DownloadBlobRequest(fileDto.Value.Value.Container, fileDto.Value.Value.Blob))

                                Using response

                                    If response.Exists Then

                                        contentType = response.ContentType

                                        Dim pageCount As Integer

                                        Using sourceDocument = New PdfDocument(New PdfReader(response.Content).TryToUnlockPdf())

                                            pageCount = sourceDocument.GetNumberOfPages

                                            merger.Merge(sourceDocument, 1, pageCount)

                                            ' Padding makes every following document start on an
                                            ' odd page: if the first has 3 pages, a blank fourth
                                            ' is added and the next begins on page 5. The blank
                                            ' page copies the size and rotation of the last merged
                                            ' page, while the recorded PageCount stays at the
                                            ' source's own 3.
                                            If pageCountOptions.EnsureEvenPageCount AndAlso Not item.IsLast AndAlso pageCount Mod 2 <> 0 Then
                                                Dim pageOrg = destinationDocument.GetPage(destinationDocument.GetNumberOfPages())
                                                Dim sizeOrg = pageOrg.GetPageSize
                                                Dim extraPageSize As iText.Kernel.Geom.PageSize = New iText.Kernel.Geom.PageSize(sizeOrg.GetWidth, sizeOrg.GetHeight)

                                                Dim extraPage = destinationDocument.AddNewPage(extraPageSize)

                                                extraPage.SetRotation(pageOrg.GetRotation())

                                                If pageCountOptions.UseBlankPageWatermark Then

                                                    ' The canvas is bounded by the original page size,
                                                    ' so the notice sits at half its width and height.
                                                    Dim canvas As New Canvas(extraPage, sizeOrg)
                                                    canvas.ShowTextAligned("This page intentionally left blank", extraPageSize.GetWidth() / 2, extraPageSize.GetHeight() / 2, TextAlignment.CENTER)
                                                    canvas.Close()

                                                End If

                                            End If

                                            sourceDocument.Close()

                                        End Using

                                        mergedPdfResult = True

                                        ' Copies the input entry into a new K carrying the counted
                                        ' pages; the input dictionary is left unchanged.
                                        bufferSortedDictionary.Add(fileDto.Key, New K With {.IsSuccess = fileDto.Value.IsSuccess, .Message = fileDto.Value.Message, .Value = New AzureFileDefinition(fileDto.Value.Value.Container, fileDto.Value.Value.Blob) With {.FileName = fileDto.Value.Value.FileName, .PageCount = pageCount, .ContentType = fileDto.Value.Value.ContentType}})
                                    Else
                                        ' A missing blob becomes a failure entry but does not stop
                                        ' the merge or reset mergedPdfResult.
                                        bufferSortedDictionary.Add(fileDto.Key, New K With {.IsSuccess = False, .Message = "Missing source files in merge and page count."})
                                    End If
                                End Using


                            End If

                        Next

                        ' Closing writes the PDF trailer into the stream; the output is complete
                        ' for upload only after this.
                        destinationDocument.Close()
                        Await destinationPdfWriter.FlushAsync()

                        ' Rewinds so the upload reads from the first byte rather than from where
                        ' writing ended.
                        If stream.CanSeek Then
                            stream.Position = 0
                        End If

                        Dim saveRequest = New SaveBlobStreamRequest(stream, _targetContainer, outputFile, contentType)

                        Await _blobService.SaveAsync(saveRequest)


                    End Using

                End Using

            End Using

        Catch ex As Exception
            mergedPdfResult = False
            result.Message = ex.Message
        End Try

        result.IsSuccess = mergedPdfResult
        result.Value = bufferSortedDictionary

        Return result

    End Function

    ''' <summary>
    ''' Downloads each successful entry only to count its pages and returns copies carrying that
    ''' count. Success means at least one count was taken without an exception, and missing blobs
    ''' become failure entries.
    ''' </summary>
    Public Async Function SetPageCount(Of T As {CorePFResult(Of AzureFileDefinition), New})(inputFilesResults As SortedDictionary(Of TLetterRecipient, T)) As Task(Of CorePFResult(Of SortedDictionary(Of TLetterRecipient, T)))

        Dim result = New CorePFResult(Of SortedDictionary(Of TLetterRecipient, T))

        Dim bufferSortedDictionary = New SortedDictionary(Of TLetterRecipient, T)

        Dim successUnlock As Boolean = False

        Try

            For Each item In inputFilesResults

                If item.Value.IsSuccess Then

                    Dim pageCount As Integer

                    Dim response = Await _blobService.DownloadAsync(New DownloadBlobRequest(item.Value.Value))

                    Using response

                        If response.Exists Then

                            Using pdfDocument = New PdfDocument(New PdfReader(response.Content).TryToUnlockPdf())
                                pageCount = pdfDocument.GetNumberOfPages
                                pdfDocument.Close()
                            End Using

                            successUnlock = True
                            bufferSortedDictionary.Add(item.Key, New T With {.IsSuccess = item.Value.IsSuccess, .Message = item.Value.Message, .Value = New AzureFileDefinition(item.Value.Value.Container, item.Value.Value.Blob) With {.FileName = item.Value.Value.FileName, .PageCount = pageCount, .ContentType = item.Value.Value.ContentType}})
                        Else
                            bufferSortedDictionary.Add(item.Key, New T With {.IsSuccess = False, .Message = "Missing source files in page count."})
                        End If

                    End Using


                End If

            Next


        Catch exFile As Exception
            ' An exception turns the overall result into a failure but keeps the entries counted
            ' before it.
            successUnlock = False
            result.Message = exFile.Message
        End Try

        result.IsSuccess = successUnlock
        result.Value = bufferSortedDictionary

        Return result

    End Function

End Class
