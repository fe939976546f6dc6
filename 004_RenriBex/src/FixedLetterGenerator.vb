' Prepares a per-recipient PDF letter from one uploaded attachment in blob storage and returns a
' sorted map from each recipient to its outcome. Run first sets the working blob path from the
' transaction id. It then either copies the whole attachment once per recipient or, for a merge
' file, splits it into equal page runs, one per recipient. Both prep paths seed the map with every
' recipient and fill each entry with either a success pointing at a blob or an error message. A
' page-count step, optionally also merging files, runs through AzurePdfMergeHelper, and any
' success left with zero pages becomes a bad-letter error.
Imports System.IO
Imports System.Threading
Imports Alvinex.Core
Imports Alvinex.Core.Models.Common
Imports Alvinex.Core.Models.MailFuze
Imports Alvinex.Core.Models.Utilities
Imports Alvinex.Core.Models.Utilities.PdfUtilities
Imports Alvinex.Core.BlobStorage
Imports Alvinex.Core.Services.Common
Imports iText.Kernel.Pdf
Imports iText.Kernel.Utils
Imports Microsoft.Extensions.Logging
Imports Microsoft.Extensions.Logging.Abstractions
''' <summary>
''' Generic over the recipient type so results can be keyed by recipient in a SortedDictionary
''' ordered by that type's default comparer.
''' </summary>
Public Class FixedLetterGenerator(Of TLetterRecipient As LetterRecipientBase)
    Private ReadOnly _transactionId As Guid
    ''' <summary>
    ''' Identifies the shared attachment that AzureAttachmentHelper resolves to metadata and a blob
    ''' location in both prep paths.
    ''' </summary>
    Private _fixedLetterAttachmentID As Guid = Guid.Empty

    ''' <summary>
    ''' Chooses the prep path in Run: true splits one multi-page merge file across recipients, false
    ''' gives every recipient a copy of the same file.
    ''' </summary>
    Private ReadOnly _isMergeFile As Boolean
    Private ReadOnly _documentDimensionsConstraints As DocumentDimensionsConstraints
    ''' <summary>
    ''' Container for the per-recipient copies in the fixed path and for the merge helper; split
    ''' merge-file parts are written to the "working" container instead.
    ''' </summary>
    Private ReadOnly _targetContainer As String
    Private ReadOnly _blobService As IBlobService
    Private ReadOnly _logger As ILogger
    Public Sub New(blobService As IBlobService, transactionId As Guid, fixedLetterAttachmentID As Guid, isMergeFile As Boolean, documentDimensionsConstraints As DocumentDimensionsConstraints, targetContainer As String, Recipients As IEnumerable(Of TLetterRecipient), Optional logger As ILogger = Nothing)
        _blobService = blobService
        _transactionId = transactionId
        _fixedLetterAttachmentID = fixedLetterAttachmentID
        _isMergeFile = isMergeFile
        _documentDimensionsConstraints = documentDimensionsConstraints
        _targetContainer = targetContainer
        Me.Recipients = Recipients
        ' A missing logger falls back to NullLogger, so later LogError calls need no null check.
        _logger = If(logger, NullLogger.Instance)
    End Sub

    Private Property Recipients As IEnumerable(Of TLetterRecipient)

    ''' <summary>
    ''' Set by SetWorkingBlobPath at the start of Run; the fixed prep path uses it as the folder for
    ''' per-recipient blobs, so Run must call that first.
    ''' </summary>
    Private Property WorkingBlobPath As String

    ''' <summary>
    ''' Splitter that writes each split part to the local file path of the next queued Uri. The
    ''' queue needs at least as many entries as parts, or Dequeue throws InvalidOperationException.
    ''' </summary>
    Private Class CustomSplitter
        Inherits PdfSplitter

        Private ReadOnly _docPaths As Queue(Of Uri)

        Public Sub New(ByRef pdfDocument As PdfDocument, ByRef docPaths As Queue(Of Uri))
            MyBase.New(pdfDocument)
            _docPaths = docPaths
        End Sub

        Protected Overrides Function GetNextPdfWriter(documentPageRange As PageRange) As PdfWriter
            Dim docPath As Uri = _docPaths.Dequeue()

            Return New PdfWriter(docPath.LocalPath)
        End Function
    End Class

    ''' <summary>
    ''' Splitter that sends each part to blob storage. The k-th part produced is paired with the
    ''' k-th queued save request, so the queue order decides which recipient gets which pages.
    ''' </summary>
    Private Class AzureCustomSplitter
        Inherits PdfSplitter

        Private ReadOnly _blobService As IBlobService
        Private ReadOnly _docPaths As Queue(Of SaveBlobStreamRequest)

        Public Sub New(ByRef blobService As IBlobService, pdfDocument As PdfDocument, ByRef docPaths As Queue(Of SaveBlobStreamRequest))
            MyBase.New(pdfDocument)
            ' The source document is told not to close its writer when it is closed.
            pdfDocument.SetCloseWriter(False)
            _blobService = blobService
            _docPaths = docPaths
        End Sub

        Protected Overrides Function GetNextPdfWriter(documentPageRange As PageRange) As PdfWriter
            Dim docPath As SaveBlobStreamRequest = _docPaths.Dequeue()

            ' Each part is buffered in a fresh MemoryStream inside an AzurePdfWriter that holds
            ' the blob service and target request, and it is persisted later by the caller.
            Return New AzurePdfWriter(New MemoryStream(), _blobService, docPath)
        End Function
    End Class

    ''' <summary>
    ''' Gives every key the same single MailFuzeResult instance carrying the status and message, so
    ''' a later change to one entry's result shows on all of them. An empty map is left untouched.
    ''' </summary>
    Private Sub AssignErrorToEachRecipient(ByRef results As SortedDictionary(Of TLetterRecipient, MailFuzeResult), rmStatus As MailFuzeResult.ProcessStatus, message As String)
        Dim keys As SortedDictionary(Of TLetterRecipient, MailFuzeResult).KeyCollection = results.Keys
        Dim mailFuzeResult As New MailFuzeResult() With {.Status = rmStatus, .Message = message}
        If keys.Count > 0 Then
            For i As Integer = 0 To keys.Count - 1
                If results.ContainsKey(keys(i)) Then
                    results(keys(i)) = mailFuzeResult
                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' Always succeeds with the transaction id string as the path; Run still checks the result and
    ''' throws with the logged message on failure.
    ''' </summary>
    Private Function SetWorkingBlobPath() As Models.Common.CorePFResult
        WorkingBlobPath = _transactionId.ToString()
        Return New Models.Common.CorePFResult() With {.IsSuccess = True}
    End Function


    ''' <summary>
    ''' Returns the map with one entry per recipient. The mergeLetters flag only chooses whether the
    ''' page-count step also merges the files.
    ''' </summary>
    Public Async Function Run(mergeLetters As Boolean) As Task(Of SortedDictionary(Of TLetterRecipient, MailFuzeResult))
        Dim setWorkingBlobPathResult As Models.Common.CorePFResult = SetWorkingBlobPath()
        If setWorkingBlobPathResult.IsSuccess = False Then
            _logger.LogError(setWorkingBlobPathResult.Message)
            Throw New Exception(setWorkingBlobPathResult.Message)
        End If

        Dim fixedLetterPrepResult As SortedDictionary(Of TLetterRecipient, MailFuzeResult) = Nothing
        Dim setPageCountAndMergeDownloadedFilesResult As Models.Common.CorePFResult(Of SortedDictionary(Of TLetterRecipient, MailFuzeResult)) = Nothing

        ' Default message for zero-page letters; it is replaced by the page-count step's message
        ' when that step fails.
        Dim notAttachedError As String = "The uploaded PDF attachment has zero pages."

        If _isMergeFile Then
            fixedLetterPrepResult = Await RunSplitMergeFileLetterPrep()
        Else
            fixedLetterPrepResult = Await RunFixedLetterPrep()
        End If

        If mergeLetters Then
            setPageCountAndMergeDownloadedFilesResult = Await SetPageCountAndMergeDownloadedFiles(fixedLetterPrepResult)
        Else
            setPageCountAndMergeDownloadedFilesResult = Await SetPageCount(fixedLetterPrepResult)
        End If

        If setPageCountAndMergeDownloadedFilesResult.IsSuccess = False Then
            notAttachedError = setPageCountAndMergeDownloadedFilesResult.Message
        Else
            ' On success, the entries returned by the page-count step are folded into the prep
            ' results through the dictionary extension.
            IDictionaryExtensions.MergeWith(fixedLetterPrepResult, setPageCountAndMergeDownloadedFilesResult.Value)
        End If

        For Each result In fixedLetterPrepResult
            ' AndAlso short-circuits, so entries that already failed, whose Value may be Nothing,
            ' are never read for a page count.
            If result.Value.IsSuccess = True AndAlso result.Value.Value.PageCount = 0 Then
                result.Value.IsSuccess = False
                result.Value.Message = notAttachedError
                result.Value.Status = MailFuzeResult.ProcessStatus.BadLetter
            End If
        Next

        Return fixedLetterPrepResult
    End Function

    Private Async Function RunFixedLetterPrep() As Task(Of IDictionary(Of TLetterRecipient, MailFuzeResult))
        ' Seeds one Nothing entry per recipient so every recipient appears in the result even if
        ' later steps fail; ToDictionary throws on duplicate recipients.
        Dim retVal As New SortedDictionary(Of TLetterRecipient, MailFuzeResult)(Recipients.ToDictionary(Function(x) x, Function(y) DirectCast(Nothing, MailFuzeResult)))
        Dim azAttachmentHelper As New AzureAttachmentHelper(_blobService, AttachmentHelperFileSource.ShareData, WorkingBlobPath, _fixedLetterAttachmentID, CancellationToken.None)
        Dim processStatus As MailFuzeResult.ProcessStatus = MailFuzeResult.ProcessStatus.Success
        Dim attachmentMeta As AttachmentMeta = Await azAttachmentHelper.GetAttachmentMeta()
        Dim azFileDef As AzureFileDefinition = azAttachmentHelper.GetAttachmentFilePath(attachmentMeta)

        ' AndAlso skips the existence check when no file definition was resolved, and fileExists
        ' stays False.
        Dim fileExists As Boolean = azFileDef IsNot Nothing AndAlso Await _blobService.ExistsAsync(New GetBlobRequest(azFileDef))
        Dim azWorkingFileDef As AzureFileDefinition = Nothing
        If azFileDef IsNot Nothing AndAlso fileExists Then
            ' The attachment is first copied from shared data into the working area for this
            ' transaction, and metadata and path are re-read from the copy.
            Dim azHelper As AzureAttachmentHelper = Await azAttachmentHelper.CopyTo(AttachmentHelperFileSource.Working, _transactionId)
            attachmentMeta = Await azHelper.GetAttachmentMeta()
            azFileDef = azHelper.GetAttachmentFilePath(attachmentMeta)
            If Not _documentDimensionsConstraints.ValidDocumentDimensions Then
                processStatus = MailFuzeResult.ProcessStatus.Success_DocumentScaled
                ' When dimensions are invalid, scaling runs on an "_alt" copy so the working copy
                ' keeps the original pages; processStatus ends back at Success after Scale
                ' returns.
                azWorkingFileDef = azFileDef.CloneDefinitionWithPostfix("_alt")
                Await _blobService.CopyAsync(New CopyBlobRequest(azFileDef, azWorkingFileDef))
                Await (New PdfDocumentRescalingHelper(_blobService, _documentDimensionsConstraints.TargetDocumentDimensions.DocumentWidth, _documentDimensionsConstraints.TargetDocumentDimensions.DocumentHeight, _documentDimensionsConstraints.ResizePermitted)).Scale(New DownloadBlobRequest(azWorkingFileDef))
                processStatus = MailFuzeResult.ProcessStatus.Success
            Else
                azWorkingFileDef = azFileDef
            End If
        End If

        ' Stays Nothing when the attachment was not found, which sends every recipient to the
        ' error branch below.
        If azWorkingFileDef IsNot Nothing Then
            For Each Recipient As TLetterRecipient In Recipients
                Try
                    ' The name is built as transaction--RecipientID--newGuid plus the original
                    ' extension. The fresh Guid keeps blob names distinct even if two recipients
                    ' share a RecipientID.
                    Dim destFileName As String = String.Format("{0}--{1}--{2}{3}", _transactionId, Recipient.RecipientID, Guid.NewGuid, IO.Path.GetExtension(attachmentMeta.FileName))
                    Dim destPath As String = IO.Path.Combine(WorkingBlobPath, destFileName)
                    Dim recipientAzDef As New AzureFileDefinition(_targetContainer, destPath)
                    Await _blobService.CopyAsync(New CopyBlobRequest(azWorkingFileDef, recipientAzDef))
                    retVal(Recipient) = New MailFuzeResult() With {.IsSuccess = True, .Status = processStatus, .Value = recipientAzDef}
                Catch ex As Exception
                    ' A failed copy affects only this recipient; IsSuccess keeps its default and
                    ' the exception message is recorded.
                    retVal(Recipient) = New MailFuzeResult() With {.Status = processStatus, .Message = ex.Message}
                End Try
            Next
        Else
            ' Like AssignErrorToEachRecipient, one shared result instance is given to every
            ' recipient when no working file exists.
            Dim mailFuzeResultKeys = retVal.Keys
            Dim mailFuzeResultItem = New MailFuzeResult() With {.Status = processStatus, .Message = "Unable to copy attachment to letter."}
            If mailFuzeResultKeys.Count > 0 Then
                For i As Integer = 0 To mailFuzeResultKeys.Count - 1
                    If retVal.ContainsKey(mailFuzeResultKeys(i)) Then
                        retVal(mailFuzeResultKeys(i)) = mailFuzeResultItem
                    End If
                Next
            End If
        End If

        Return retVal
    End Function

    Public Async Function RunSplitMergeFileLetterPrep() As Task(Of IDictionary(Of TLetterRecipient, MailFuzeResult))
        Dim retVal As New SortedDictionary(Of TLetterRecipient, MailFuzeResult)(Recipients.ToDictionary(Function(x) x, Function(y) DirectCast(Nothing, MailFuzeResult)))

        ' Looks up the same attachment as the fixed path, but passes "NA" rather than
        ' WorkingBlobPath as the helper's path argument.
        Dim azAttachmentHelper As New AzureAttachmentHelper(_blobService, AttachmentHelperFileSource.ShareData, "NA", _fixedLetterAttachmentID, CancellationToken.None)
        Dim processStatus As MailFuzeResult.ProcessStatus = MailFuzeResult.ProcessStatus.Success
        Dim attachmentMeta As AttachmentMeta = Await azAttachmentHelper.GetAttachmentMeta()
        Dim azFileDef As AzureFileDefinition = azAttachmentHelper.GetAttachmentFilePath(attachmentMeta)
        Dim azWorkingFileDef As AzureFileDefinition = Nothing

        Dim fileExists As Boolean = azFileDef IsNot Nothing AndAlso Await _blobService.ExistsAsync(
         New GetBlobRequest(azFileDef.Container, azFileDef.Blob))

        If azFileDef IsNot Nothing AndAlso fileExists Then

            Dim azHelper As AzureAttachmentHelper = Await azAttachmentHelper.CopyTo(AttachmentHelperFileSource.Working, _transactionId)
            attachmentMeta = Await azHelper.GetAttachmentMeta()
            azFileDef = azHelper.GetAttachmentFilePath(attachmentMeta)
            ' Unlike the fixed path, the merge file is always copied to "_alt" and scaled,
            ' whatever the dimension constraints say.
            processStatus = MailFuzeResult.ProcessStatus.Success_DocumentScaled
            azWorkingFileDef = azFileDef.CloneDefinitionWithPostfix("_alt")
            Await _blobService.CopyAsync(New CopyBlobRequest(azFileDef, azWorkingFileDef))
            Await (New PdfDocumentRescalingHelper(_blobService, _documentDimensionsConstraints.TargetDocumentDimensions.DocumentWidth, _documentDimensionsConstraints.TargetDocumentDimensions.DocumentHeight, _documentDimensionsConstraints.ResizePermitted)).Scale(New DownloadBlobRequest(azWorkingFileDef))
            processStatus = MailFuzeResult.ProcessStatus.Success


        Else
            ' Reached only when the file is missing or unresolved, so azWorkingFileDef is Nothing
            ' here or the definition of a blob that was not found.
            azWorkingFileDef = azFileDef
        End If


        If azWorkingFileDef IsNot Nothing Then
            Try
                ' The blob content is copied into a seekable MemoryStream and rewound, because
                ' PdfReader reads from the current position.
                Using stream As New MemoryStream
                    Dim docStream As DownloadBlobResponse = Await _blobService.DownloadAsync(New DownloadBlobRequest(azWorkingFileDef))

                    Using docStream
                        If docStream.Exists Then
                            docStream.Content.CopyTo(stream)
                            stream.Position = 0
                            Using reader = New PdfReader(stream)

                                Dim pdfDocument = New PdfDocument(reader)
                                Dim pageCount = pdfDocument.GetNumberOfPages()
                                Dim documentCount As Integer = CInt(pageCount.ToString())
                                ' Example: 12 pages and 4 recipients give 3 pages per file. With
                                ' no recipients the Mod below throws DivideByZeroException, which
                                ' the Catch absorbs, leaving an empty map.
                                Dim pagesPerFile As Double = Math.Floor(documentCount / Recipients.Count)


                                ' Only an exact split is accepted. For example, 10 pages for 4
                                ' recipients leaves 2, and every recipient gets the mismatch error
                                ' instead of uneven letters.
                                If (documentCount Mod Recipients.Count) = 0 Then

                                    Dim azureAttachmentWriteCollector As New Queue(Of SaveBlobStreamRequest)
                                    For Each recipient As TLetterRecipient In Recipients
                                        ' One save request per recipient, in Recipients order,
                                        ' named RecipientID-originalFileName under the transaction
                                        ' folder in the "working" container.
                                        azureAttachmentWriteCollector.Enqueue(New SaveBlobStreamRequest(Nothing, New AzureFileDefinition("working",
                                                                                                  IO.Path.Combine(_transactionId.ToString(),
                                                                                                   String.Format("{0}-{1}", recipient.RecipientID, attachmentMeta.FileName)),
                                                                                                  Nothing, attachmentMeta.ContentType)))
                                    Next

                                    Dim splitter = New AzureCustomSplitter(_blobService, pdfDocument, azureAttachmentWriteCollector)
                                    ' Splits into consecutive runs of pagesPerFile pages, so the
                                    ' first run goes to the first queued recipient.
                                    Dim documentList = splitter.SplitByPageCount(CInt(pagesPerFile))

                                    For Each docDef In documentList
                                        ' The writer is taken before Close, which finishes the
                                        ' part's PDF into the writer's stream; PersistAndClose
                                        ' then stores that buffer.
                                        Dim pdfWriter = DirectCast(docDef.GetWriter(), AzurePdfWriter)
                                        docDef.Close()
                                        Await pdfWriter.PersistAndClose()
                                    Next

                                    ' Each recipient's result rebuilds the same blob path used in
                                    ' the queued request, so the result points at the part just
                                    ' written.
                                    For Each recipient As TLetterRecipient In Recipients
                                        retVal(recipient) =
                                        New MailFuzeResult() With {.IsSuccess = True,
                                                                   .Status = processStatus,
                                                                   .Value =
                                                                  New AzureFileDefinition("working",
                                                                                          IO.Path.Combine(_transactionId.ToString(),
                                                                                                   String.Format("{0}-{1}", recipient.RecipientID, attachmentMeta.FileName)),
                                                                                          Nothing, attachmentMeta.ContentType)
                                                                  }

                                    Next

                                Else
                                    AssignErrorToEachRecipient(retVal, processStatus, "Page count mismatch; The number of pages / recipient in the merge file don't balance.")
                                End If
                            End Using
                        Else
                            AssignErrorToEachRecipient(retVal, processStatus, String.Format("Custom letter file not found {0}.", azWorkingFileDef))
                        End If
                    End Using
                End Using

            Catch ex As Exception
                ' Any failure in download, parse, split or persist marks every recipient with the
                ' exception message, even if some parts were already stored.
                AssignErrorToEachRecipient(retVal, processStatus, ex.Message)
            End Try
            Return retVal
        Else
            AssignErrorToEachRecipient(retVal, processStatus, "Unable to copy merge file attachment to letter.")
        End If

        Return retVal
    End Function

    Private Async Function SetPageCountAndMergeDownloadedFiles(runLetterTemplatesResult As SortedDictionary(Of TLetterRecipient, MailFuzeResult)) As Task(Of Models.Common.CorePFResult(Of SortedDictionary(Of TLetterRecipient, MailFuzeResult)))
        Dim fileMerger As New AzurePdfMergeHelper(Of TLetterRecipient)(_blobService, _targetContainer)
        ' Delegates to the merge helper, which returns page counts along with merged files for the
        ' transaction.
        Return Await fileMerger.MergePdfFilesAndSetPageCount(runLetterTemplatesResult, _transactionId.ToString)
    End Function

    Private Async Function SetPageCount(runLetterTemplatesResult As SortedDictionary(Of TLetterRecipient, MailFuzeResult)) As Task(Of Models.Common.CorePFResult(Of SortedDictionary(Of TLetterRecipient, MailFuzeResult)))
        Dim fileMerger As New AzurePdfMergeHelper(Of TLetterRecipient)(_blobService, _targetContainer)
        ' Delegates only page counting to the same helper, leaving each recipient's file as it is.
        Return Await fileMerger.SetPageCount(runLetterTemplatesResult)
    End Function


End Class
