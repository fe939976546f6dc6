' Produces one letter PDF per recipient in blob storage for a transaction. It either splits a
' single uploaded merge PDF into equal page runs per recipient, or hands the work to
' FixedLetterGenerator. Run drives the flow: RunSplitMergeFileLetterPrep copies the attachment
' into the "working" container under the transaction id, rescales a copy, splits it and records a
' result per recipient; AzurePdfMergeHelper then sets page counts and optionally merges. Run then
' fails zero-page results, moves each successful letter into the target container under a dated
' path, and clears the transaction's working folder. Results live in a SortedDictionary keyed by
' recipient, so T must be orderable by the default comparer or adding keys throws.
Option Explicit On
Imports System.Xml.Serialization
Imports Alvinex.Core.BlobStorage
Imports iText.Kernel.Pdf
Imports iText.Kernel.Utils
Imports Alvinex.Core.Models.MailFuze
Imports Microsoft.Extensions.Logging
Imports System.Collections.Concurrent
Imports Alvinex.Core.Services.Common
Imports Alvinex.Core.Models.Utilities.PdfUtilities
Imports System.Threading
Imports Microsoft.Extensions.Logging.Abstractions
Imports Alvinex.Core.Models.Common

Public Class CustomLetterGenerator(Of T As LetterRecipientBase)
    Private ReadOnly _blobService As IBlobService
    Private ReadOnly _transactionId As Guid
    ''' <summary>
    ''' Identifies the uploaded attachment that AzureAttachmentHelper looks up, and is also passed
    ''' on to FixedLetterGenerator.
    ''' </summary>
    Private ReadOnly _fixedLetterAttachmentID As Guid = Guid.Empty
    ''' <summary>
    ''' Chooses in Run between splitting one uploaded merge file and delegating to
    ''' FixedLetterGenerator.
    ''' </summary>
    Private ReadOnly _isMergeFile As Boolean
    Private ReadOnly _documentDimensionsConstraints As DocumentDimensionsConstraints
    Private ReadOnly _targetContainer As String
    ''' <summary>
    ''' Only its year, month and day are used, as folder segments of the final blob name.
    ''' </summary>
    Private ReadOnly _createdOn As Date
    Private ReadOnly _logger As ILogger


    <Obsolete("CustomLetterGenerator is obsolete. Use FixedLetterGenerator with Custom letter part instead.", True)>
    Sub New(blobService As IBlobService, transactionId As Guid, fixedLetterAttachmentID As Guid, isMergeFile As Boolean, documentDimensionsConstraints As DocumentDimensionsConstraints, targetContainer As String, createdOn As DateTime, Recipients As IEnumerable(Of T), Optional logger As ILogger = Nothing)
        _blobService = blobService
        _transactionId = transactionId
        _fixedLetterAttachmentID = fixedLetterAttachmentID
        _isMergeFile = isMergeFile
        _documentDimensionsConstraints = documentDimensionsConstraints
        _targetContainer = targetContainer
        _createdOn = createdOn
        Me.Recipients = Recipients
        ' Falling back to NullLogger means the logger handed to FixedLetterGenerator is never
        ' Nothing.
        _logger = If(logger, NullLogger.Instance)
    End Sub
    ''' <summary>
    ''' Its enumeration order decides which page run each recipient gets, because the split queue is
    ''' filled in this order.
    ''' </summary>
    Private Property Recipients As IEnumerable(Of T)

    ''' <summary>
    ''' Overwrites every existing entry with the same status and message, so one failure marks the
    ''' whole batch; an empty dictionary is left unchanged.
    ''' </summary>
    Private Sub AssignErrorToEachRecipient(ByRef results As SortedDictionary(Of T, MailFuzeResult), rmStatus As MailFuzeResult.ProcessStatus, message As String)
        Dim keys = results.Keys
        ' A single instance is shared by all keys, so mutating one entry's fields later changes
        ' every entry that got this error.
        Dim errResult = New MailFuzeResult With {
            .Status = rmStatus,
            .Message = message
        }
        If keys.Count > 0 Then
            ' Each ElementAtOrDefault starts a fresh enumeration of the keys, so assigning values
            ' inside the loop never invalidates an enumerator in use.
            For index = 0 To keys.Count - 1
                If results.ContainsKey(keys.ElementAtOrDefault(index)) Then
                    results(keys.ElementAtOrDefault(index)) = errResult
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Sends each split part to a local file taken from the queue; the queue needs at least one
    ''' path per part, or Dequeue throws.
    ''' </summary>
    Private Class CustomSplitter
        Inherits PdfSplitter

        Private ReadOnly _docPaths As Queue(Of Uri)

        Public Sub New(ByRef pdfDocument As PdfDocument, ByRef docPaths As Queue(Of Uri))
            MyBase.New(pdfDocument)
            _docPaths = docPaths
        End Sub

        Protected Overrides Function GetNextPdfWriter(documentPageRange As PageRange) As PdfWriter
            Dim target = _docPaths.Dequeue
            Return New PdfWriter(target.LocalPath)
        End Function
    End Class

    ''' <summary>
    ''' Sends each split part to a blob instead of a file: every part is buffered in its own
    ''' MemoryStream and tagged with the next queued save request.
    ''' </summary>
    Private Class AzureCustomSplitter
        Inherits PdfSplitter

        Private ReadOnly _blobService As IBlobService
        Private ReadOnly _docPaths As Queue(Of SaveBlobStreamRequest)

        Public Sub New(ByRef blobService As IBlobService, pdfDocument As PdfDocument, ByRef docPaths As Queue(Of SaveBlobStreamRequest))
            MyBase.New(pdfDocument)
            ' Stops closing the source document from also closing its writer.
            pdfDocument.SetCloseWriter(False)
            _blobService = blobService
            _docPaths = docPaths
        End Sub

        Protected Overrides Function GetNextPdfWriter(documentPageRange As PageRange) As PdfWriter
            Dim target = _docPaths.Dequeue

            ' Queue order equals part order, so the n-th dequeued request receives the n-th page
            ' run; an empty queue makes Dequeue throw.
            Return New AzurePdfWriter(New IO.MemoryStream(), _blobService, target)
        End Function
    End Class


    ''' <summary>
    ''' Builds per-recipient letters, then finalises them by rejecting empty PDFs and moving the
    ''' rest out of the working area.
    ''' </summary>
    Public Overloads Async Function Run(mergeLetters As Boolean) As Task(Of SortedDictionary(Of T, MailFuzeResult))
        Dim pageCountRunLetterTemplatesResult As SortedDictionary(Of T, MailFuzeResult)
        ' Becomes the page-count helper's failure message when that helper fails, so zero-page
        ' entries then carry the helper's reason instead.
        Dim rscMessage As String = "The uploaded PDF attachment has zero pages."


        '***Detect custom letter type: stationary header with html file or attachment.
        If _isMergeFile Then
            '***Copy file(s) to each recipient's letter container.
            pageCountRunLetterTemplatesResult = Await RunSplitMergeFileLetterPrep()

            '***Merge downloaded letter attachments.
            If mergeLetters Then
                Dim setPageCountFileResult = Await SetPageCountAndMergeDownloadedFiles(pageCountRunLetterTemplatesResult)
                ' On failure the prep results are kept unchanged; only the zero-page message is
                ' affected.
                If Not setPageCountFileResult.IsSuccess Then
                    rscMessage = setPageCountFileResult.Message
                Else
                    pageCountRunLetterTemplatesResult.MergeWith(setPageCountFileResult.Value)
                End If
            Else
                Dim setPageCountFileResult = Await SetPageCount(pageCountRunLetterTemplatesResult)
                If Not setPageCountFileResult.IsSuccess Then
                    rscMessage = setPageCountFileResult.Message
                Else
                    pageCountRunLetterTemplatesResult.MergeWith(setPageCountFileResult.Value)
                End If
            End If

        Else
            '***Custom as email body and stationery.
            pageCountRunLetterTemplatesResult = Await New FixedLetterGenerator(Of T)(_blobService, _transactionId, _fixedLetterAttachmentID, False, _documentDimensionsConstraints, "working", Recipients, _logger).Run(mergeLetters)
        End If

        '***Pageless PDF file.
        For Each mergeLetterTemplateResult In pageCountRunLetterTemplatesResult
            '***Skip failed runs.
            If Not mergeLetterTemplateResult.Value.IsSuccess Then
                Continue For
            End If
            ' A zero-page letter is turned into an error here, not moved, so it keeps pointing at
            ' the working copy.
            If mergeLetterTemplateResult.Value.Value.PageCount = 0 Then
                mergeLetterTemplateResult.Value.IsSuccess = False
                mergeLetterTemplateResult.Value.Message = rscMessage
                mergeLetterTemplateResult.Value.Status = MailFuzeResult.ProcessStatus.Error
                Continue For
            End If

            ' Example: a creation month of 3 gives the segment "03", and a working blob
            ' "x/12-a.pdf" ends as "<transaction id>--12-a.pdf" under year, month and day folders.
            Dim targetBlob As String = IO.Path.Combine(_createdOn.Year, _createdOn.Month.ToString("00"), _createdOn.Day.ToString("00"), $"{_transactionId}--{IO.Path.GetFileName(mergeLetterTemplateResult.Value.Value.Blob)}")


            Dim targetAFD As New AzureFileDefinition(_targetContainer, targetBlob, Nothing, Nothing) With {
                .FileName = IO.Path.GetFileName(mergeLetterTemplateResult.Value.Value.Blob),
                .ContentType = mergeLetterTemplateResult.Value.Value.ContentType
            }

            ' The move must finish before the reference is replaced, since the result then
            ' describes the target location only.
            Await _blobService.MoveAsync(New MoveBlobRequest(mergeLetterTemplateResult.Value.Value, targetAFD), Threading.CancellationToken.None)

            '***Update successful attachment references.
            mergeLetterTemplateResult.Value.Value = targetAFD
        Next

        '***Delete working directory.
        Await _blobService.DeleteAsync(New DeleteAllBlobsInPathRequest("working", _transactionId.ToString), Threading.CancellationToken.None)

        ' Everything under working/<transaction id> is gone now, so entries that were skipped as
        ' failed may name blobs that no longer exist.
        Return pageCountRunLetterTemplatesResult
    End Function

    ''' <summary>
    ''' Seeds one entry per recipient with Nothing, then fills every entry with either a split file
    ''' or the same error. ToDictionary throws on duplicate recipients.
    ''' </summary>
    Public Async Function RunSplitMergeFileLetterPrep() As Task(Of IDictionary(Of T, MailFuzeResult))
        '***Copy the uploaded file from target source to the working directory.
        Dim finalResult As New SortedDictionary(Of T, MailFuzeResult)(Recipients.ToDictionary(Function(x) x, Function(y) DirectCast(Nothing, MailFuzeResult)))
        ' Used as the status of both the success and the error results built below.
        Dim processStatus = MailFuzeResult.ProcessStatus.Success

        Dim AAH As New AzureAttachmentHelper(_blobService, AttachmentHelperFileSource.NotCustom, "NA", _fixedLetterAttachmentID, Threading.CancellationToken.None)

        ' Metadata of the uploaded file; its FileName and ContentType shape the per-recipient blob
        ' names.
        Dim attachmentMeta = Await AAH.GetAttachmentMeta
        Dim attachmentPath = AAH.GetAttachmentFilePath(attachmentMeta)
        Dim targetLetterAttachment As AzureFileDefinition = Nothing
        ' Short-circuits when no path is known, so ExistsAsync is never called with a Nothing
        ' definition.
        If attachmentPath IsNot Nothing AndAlso Await _blobService.ExistsAsync(New GetBlobRequest(attachmentPath.Container, attachmentPath.Blob), Threading.CancellationToken.None) Then
            '***Copy to the "working" folder.
            Dim workingAAH = Await AAH.CopyTo(AttachmentHelperFileSource.Working, _transactionId)
            ' Re-read from the working copy so later names and paths refer to the copy, not the
            ' upload.
            attachmentMeta = Await workingAAH.GetAttachmentMeta
            attachmentPath = workingAAH.GetAttachmentFilePath(attachmentMeta)
            processStatus = MailFuzeResult.ProcessStatus.ToBeSplit
            ' The "_alt" copy is the one rescaled and split, leaving the working original
            ' untouched.
            targetLetterAttachment = attachmentPath.CloneDefinitionWithPostfix("_alt")

            Await _blobService.CopyAsync(New CopyBlobRequest(attachmentPath, targetLetterAttachment), Threading.CancellationToken.None)

            '***Rescale for setting the page count.
            Dim PDRH As New PdfDocumentRescalingHelper(_blobService, _documentDimensionsConstraints.TargetDocumentDimensions.DocumentWidth, _documentDimensionsConstraints.TargetDocumentDimensions.DocumentHeight, _documentDimensionsConstraints.ResizePermitted)
            ' Rescales to the configured target width and height before pages are counted, under
            ' the constraints' ResizePermitted setting.
            Await PDRH.Scale(New DownloadBlobRequest(targetLetterAttachment), Nothing)

            processStatus = MailFuzeResult.ProcessStatus.Success
        Else
            ' A missing upload is still tried: a Nothing path ends in the "Unable to copy" error,
            ' and a non-existent one in "not found".
            targetLetterAttachment = attachmentPath
        End If

        If targetLetterAttachment IsNot Nothing Then
            Try
                Using fileStream = New IO.MemoryStream
                    Using downloadBlobReponse = Await _blobService.DownloadAsync(New DownloadBlobRequest(targetLetterAttachment))
                        If downloadBlobReponse.Exists Then
                            '***Verify the custom letter page count matches the receipient count.
                            downloadBlobReponse.Content.CopyTo(fileStream)
                            ' Rewinds after copying so PdfReader starts reading at the first byte.
                            fileStream.Position = 0
                            Using documentReader = New PdfReader(fileStream)
                                '***Split and assign to recipients the retrieved file.
                                Dim pdfDocument As New PdfDocument(documentReader)
                                Dim pageCount = pdfDocument.GetNumberOfPages()
                                ' Pages per recipient, e.g. 6 pages and 3 recipients give 2, so
                                ' the first recipient gets pages 1–2, the next 3–4 and the last
                                ' 5–6.
                                Dim ppr As Double = Math.Floor(CInt(pageCount.ToString) / Recipients.Count)
                                ' Only an exact division is split. 7 pages over 3 recipients
                                ' leaves 1 and fails every recipient. With zero recipients, Mod
                                ' throws DivideByZeroException, the catch handles it and the empty
                                ' result is returned.
                                If CInt(pageCount.ToString) Mod Recipients.Count = 0 Then
                                    Dim mergeFiles As New Queue(Of SaveBlobStreamRequest)

                                    For Each recipient In Recipients
                                        ' One save request per recipient, so the queue holds
                                        ' exactly as many targets as SplitByPageCount produces
                                        ' parts.
                                        mergeFiles.Enqueue(New SaveBlobStreamRequest(Nothing, New AzureFileDefinition("working", IO.Path.Combine(_transactionId.ToString, $"{recipient.RecipientID}-{attachmentMeta.FileName}"), Nothing, attachmentMeta.ContentType)))
                                    Next

                                    Dim recipientAttachmentFiles = New AzureCustomSplitter(_blobService, pdfDocument, mergeFiles).SplitByPageCount(CInt(ppr))
                                    For Each attachment In recipientAttachmentFiles
                                        ' The writer is taken before Close, because closing the
                                        ' iText document writes its remaining objects and trailer
                                        ' into the buffer that PersistAndClose then stores.
                                        Dim attachmentWriter As AzurePdfWriter = attachment.GetWriter
                                        attachment.Close()
                                        Await attachmentWriter.PersistAndClose
                                    Next

                                    '***Update the SortedDictionary object with the documents.
                                    For Each rec In Recipients
                                        ' The path rebuilt here must match the name queued above,
                                        ' or the result would point at a blob that was never
                                        ' written.
                                        finalResult(rec) = New MailFuzeResult() With {
                                            .IsSuccess = True,
                                            .Status = processStatus,
                                            .Value = New AzureFileDefinition("working", IO.Path.Combine(_transactionId.ToString, $"{rec.RecipientID}-{attachmentMeta.FileName}"), Nothing, attachmentMeta.ContentType)
                                        }
                                    Next
                                Else
                                    ' Pages don't divide evenly, so no file is written and every
                                    ' recipient fails.
                                    AssignErrorToEachRecipient(finalResult, processStatus, "Page count mismatch; The number of pages / recipient in the merge file don't balance.")
                                End If
                            End Using

                        Else
                            '***Handle error condition when file doesn't exist but expected.
                            AssignErrorToEachRecipient(finalResult, processStatus, $"Custom letter file not found {targetLetterAttachment}.")
                        End If
                    End Using
                End Using

            Catch ex As Exception
                ' Any download, parse, split or upload exception fails all recipients with its
                ' message instead of propagating.
                AssignErrorToEachRecipient(finalResult, processStatus, ex.Message)
            End Try
        Else
            ' Reached when the attachment path could not be resolved at all.
            AssignErrorToEachRecipient(finalResult, processStatus, $"Unable to copy merge file attachment to letter.")
        End If

        Return finalResult
    End Function

    Private Async Function SetPageCountAndMergeDownloadedFiles(runLetterTemplatesResult As SortedDictionary(Of T, MailFuzeResult)) As Task(Of CorePFResult(Of SortedDictionary(Of T, MailFuzeResult)))
        ' Delegates both merging and page counting to the helper, working on the "working"
        ' container and this transaction's id.
        Dim finalPdfDocument = Await New AzurePdfMergeHelper(Of T)(_blobService, "working").MergePdfFilesAndSetPageCount(runLetterTemplatesResult, _transactionId.ToString, Nothing, Nothing)

        Return finalPdfDocument
    End Function

    Private Async Function SetPageCount(runLetterTemplatesResult As SortedDictionary(Of T, MailFuzeResult)) As Task(Of CorePFResult(Of SortedDictionary(Of T, MailFuzeResult)))
        ' Same helper and container as the merge path, but only page counts are set and no files
        ' are merged.
        Dim aph As New AzurePdfMergeHelper(Of T)(_blobService, "working")
        '***Calculate page count for letters.
        Dim setPageCountResult = Await aph.SetPageCount(runLetterTemplatesResult)

        Return setPageCountResult
    End Function

End Class
