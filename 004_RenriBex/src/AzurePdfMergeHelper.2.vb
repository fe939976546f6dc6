' Merges PDF blobs from blob storage into one PDF, saves it to a fixed target container, and
' counts each source's pages along the way. The injected blob service handles both the downloads
' and the final upload. Each batch method walks a sorted dictionary of per-recipient results in
' key order and skips entries already marked failed. For each processed key it builds a fresh
' result entry carrying the page count, so callers get a new dictionary and their inputs stay
' unchanged.
Imports Alvinex.Core.BlobStorage
Imports Alvinex.Core.Extensions
Imports iText.Kernel.Pdf
Imports iText.Kernel.Utils
Imports Microsoft.Extensions.Logging
Imports System.IO

Public Class AzurePdfMergeHelper

  Private ReadOnly _blobService As IBlobService
  ''' <summary>
  ''' Container that receives the merged output of MergePdfFilesAndSetPageCount; source blobs are
  ''' read from the containers named in their own file definitions.
  ''' </summary>
  Private ReadOnly _targetContainer As String

  Public Sub New(blobService As IBlobService, targetContainer As String)
    _blobService = blobService
    _targetContainer = targetContainer

  End Sub

  ''' <summary>
  ''' Appends every page of source, opened through TryToUnlockPdf, to a new PDF written into target;
  ''' target stays open afterwards because SetCloseStream(False) is applied before the document is
  ''' disposed.
  ''' </summary>
  Public Async Function MergePdfStreamsAndSetPageCount(source As Stream, target As Stream) As Task

    Using mem = New MemoryStream
      Await target.CopyToAsync(mem)
      Using writer = New PdfWriter(target)
        Using pdfDoc = New PdfDocument(writer)
          writer.SetCloseStream(False)
          Dim pdfMerger = New PdfMerger(pdfDoc)

          Using srcDoc = New PdfDocument(New PdfReader(source).TryToUnlockPdf)
            Dim pageCount = srcDoc.GetNumberOfPages
            pdfMerger.Merge(srcDoc, 1, pageCount)
            srcDoc.Close()
          End Using
        End Using
      End Using
    End Using
  End Function

  ''' <summary>
  ''' Builds one merged PDF in memory from the successful entries, then uploads it as outputFile.
  ''' IsSuccess is True once at least one blob was merged and nothing threw. For example, entries A
  ''' (blob exists), B (already failed) and C (blob missing) give a dictionary where A carries its
  ''' page count, C is marked failed, B is absent, and IsSuccess is True.
  ''' </summary>
  Public Async Function MergePdfFilesAndSetPageCount(Of T As {New, PFResult(Of AzureFileDefinition)})(inputFilesResults As SortedDictionary(Of LetterRecipients, T), outputFile As String) As Task(Of PFResult(Of SortedDictionary(Of LetterRecipients, T)))

    Dim resultObject = New PFResult(Of SortedDictionary(Of LetterRecipients, T))
    Dim success = False

    Dim returnValue = New SortedDictionary(Of LetterRecipients, T)

    ' Used only if no source blob exists; otherwise it is replaced by the content type of the last
    ' downloaded blob, and the merged output is saved under that type.
    Dim contentType = "application/pdf"

    Try
      Using writeMem = New MemoryStream
        Using writer = New PdfWriter(writeMem)
          Using pdfDoc = New PdfDocument(writer)
            ' Keeps writeMem open when pdfDoc is disposed, so it can still be rewound and uploaded
            ' after the inner Using blocks end.
            writer.SetCloseStream(False)
            Dim pdfMerger = New PdfMerger(pdfDoc)

            For Each fileResult In inputFilesResults

              If fileResult.Value.IsSuccess Then

                Dim downloadResult = Await _blobService.DownloadAsync(New DownloadBlobRequest(fileResult.Value.Value.Container, fileResult.Value.Value.Blob))

                Using sourceBlob = downloadResult
                  If sourceBlob.Exists Then
                    contentType = sourceBlob.ContentType

                    Dim pageCount As Integer

                    Using srcDoc = New PdfDocument(New PdfReader(sourceBlob.Content).TryToUnlockPdf)
                      pageCount = srcDoc.GetNumberOfPages
                      pdfMerger.Merge(srcDoc, 1, pageCount)
                      srcDoc.Close()
                    End Using

                    success = True

                    ' The new entry copies the input's message, container, blob, file name and
                    ' content type, and adds the page count just read; it is added in the input's
                    ' key order.
                    returnValue.Add(fileResult.Key, New T With {
                                    .IsSuccess = fileResult.Value.IsSuccess,
                                    .Message = fileResult.Value.Message,
                                    .Value = New AzureFileDefinition(fileResult.Value.Value.Container, fileResult.Value.Value.Blob, Nothing, Nothing) With {
                                       .FileName = fileResult.Value.Value.FileName,
                                       .PageCount = pageCount,
                                       .ContentType = fileResult.Value.Value.ContentType
                                       }
                                     })
                  Else
                    ' A listed but absent blob yields a failed entry and is left out of the merge,
                    ' while the other entries are still processed.
                    returnValue.Add(fileResult.Key, New T With {.IsSuccess = False, .Message = "Missing source files in merge and page count."})
                  End If

                End Using
              End If

            Next

            pdfDoc.Close()

            Await writer.FlushAsync

          End Using
        End Using

        ' Rewinds the finished PDF so the save request reads it from the start.
        writeMem.Position = 0

        Dim saveRequest = New SaveBlobStreamRequest(writeMem, _targetContainer, outputFile, contentType)
        Await _blobService.SaveAsync(saveRequest, Threading.CancellationToken.None)
      End Using

    Catch ex As Exception
      ' Any download, parse or save error clears success. returnValue still holds the entries
      ' processed before the error and is returned along with the exception message.
      success = False
      resultObject.Message = ex.Message
    End Try

    resultObject.IsSuccess = success
    resultObject.Value = returnValue
    Return resultObject

  End Function

  ''' <summary>
  ''' Runs the same walk as the merge without producing output: each existing blob is opened only to
  ''' read its page count. IsSuccess is True if at least one count was read without an exception.
  ''' </summary>
  Public Async Function SetPageCount(Of T As {New, PFResult(Of AzureFileDefinition)})(inputFilesResults As SortedDictionary(Of LetterRecipients, T)) As Task(Of PFResult(Of SortedDictionary(Of LetterRecipients, T)))

    Dim resultObject = New PFResult(Of SortedDictionary(Of LetterRecipients, T))
    Dim success = False

    Dim returnValue = New SortedDictionary(Of LetterRecipients, T)

    Try
      For Each fileResult In inputFilesResults
        If fileResult.Value.IsSuccess Then

          ' This request is built from the whole file definition rather than from its container
          ' and blob separately.
          Dim downloadResult = Await _blobService.DownloadAsync(New DownloadBlobRequest(fileResult.Value.Value))

          Using sourceBlob = downloadResult
            If sourceBlob.Exists Then

              Dim pageCount As Integer

              Using srcDoc = New PdfDocument(New PdfReader(sourceBlob.Content).TryToUnlockPdf)
                pageCount = srcDoc.GetNumberOfPages
                srcDoc.Close()
                success = True
              End Using

              returnValue.Add(fileResult.Key, New T With {
                              .IsSuccess = fileResult.Value.IsSuccess,
                              .Message = fileResult.Value.Message,
                              .Value = New AzureFileDefinition(fileResult.Value.Value.Container, fileResult.Value.Value.Blob, Nothing, Nothing) With {
                                .FileName = fileResult.Value.Value.FileName,
                                .PageCount = pageCount,
                                .ContentType = fileResult.Value.Value.ContentType
                              }
                              })
            Else
              returnValue.Add(fileResult.Key, New T With {.IsSuccess = False, .Message = "Missing source files in page count."})
            End If

          End Using
        End If
      Next
    Catch ex As Exception
      success = False
      resultObject.Message = ex.Message
    End Try

    resultObject.IsSuccess = success
    resultObject.Value = returnValue
    Return resultObject

  End Function

End Class
