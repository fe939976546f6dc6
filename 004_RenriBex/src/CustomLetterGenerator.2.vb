' Turns one uploaded PDF attachment into a letter file per recipient and files each result in a
' dated folder of a target blob container. For a merge file, Run calls
' RunSplitMergeFileLetterPrep, which copies the attachment into the "working" area under the
' transaction id, rescales a copy, and splits it into equal page runs, one per recipient. It then
' counts pages, and merges them too when asked. Otherwise FixedLetterGenerator does the work. Run
' then fails zero-page results, moves each good file to its final path and clears the
' transaction's working blobs.
Imports Alvinex.Core.BlobStorage
Imports Alvinex.Core.Models
Imports Alvinex.Core.Models.MailFuze
Imports Alvinex.Core.Models.Utilities
Imports Alvinex.Core.Services.Common
Imports iText.Kernel.Pdf
Imports Microsoft.Extensions.Logging
Imports Microsoft.Extensions.Logging.Abstractions
Imports iText.Kernel.Utils

''' <summary>
''' Every result is keyed by recipient in a SortedDictionary, so results come back in the
''' dictionary's sort order rather than input order.
''' </summary>
Public Class CustomLetterGenerator
    Private ReadOnly _blobService As IBlobService
    Private ReadOnly _transactionId As Guid
    ''' <summary>
    ''' Identifies the attachment that is read for both the merge-file path and the
    ''' FixedLetterGenerator path.
    ''' </summary>
    Private ReadOnly _fixedLetterAttachmentID As Guid = Guid.Empty
    Private ReadOnly _isMergeFile As Boolean
    Private ReadOnly _documentDimensionsConstraints As PdfUtilities.DocumentDimensionsConstraints
    Private ReadOnly _targetContainer As String
    ''' <summary>
    ''' Only the year, month and day are used, to build the destination folder in Run.
    ''' </summary>
    Private ReadOnly _createdOn As DateTime
    Private ReadOnly _logger As ILogger

    ''' <summary>
    ''' The True argument makes any call to this constructor a compile error, so instances cannot be
    ''' built from Visual Basic code.
    ''' </summary>
    <Obsolete("CustomLetterGenerator is obsolete. Use FixedLetterGenerator with Custom letter part instead.", True)>
    Public Sub New(blobService As IBlobService, transactionId As Guid, fixedLetterAttachmentID As Guid, isMergeFile As Boolean, documentDimensionsConstraints As PdfUtilities.DocumentDimensionsConstraints,
                   targetContainer As String, createdOn As Date, Recipients As IEnumerable(Of LetterRecipients), Optional logger As ILogger = Nothing)

        _blobService = blobService
        _transactionId = transactionId
        _fixedLetterAttachmentID = fixedLetterAttachmentID
        _isMergeFile = isMergeFile
        _documentDimensionsConstraints = documentDimensionsConstraints
        _targetContainer = targetContainer
        _createdOn = createdOn
        Me.Recipients = Recipients
        ' A missing logger becomes NullLogger.Instance, so later code can log without null checks.
        _logger = If(logger, NullLogger.Instance)
    End Sub

    ''' <summary>
    ''' Gives every recipient already in the dictionary the same single RentManagerResult object, so
    ''' a later change to one entry's result shows in all of them. Recipients absent from the
    ''' dictionary get nothing, and an empty dictionary is left as it is.
    ''' </summary>
    Private Sub AssignErrorToEachRecipient(ByRef results As SortedDictionary(Of LetterRecipients, RentManagerResult), rmStatus As RentManagerResult.RentManagerStatus, message As String)
        Dim keys As SortedDictionary(Of LetterRecipients, RentManagerResult).KeyCollection = results.Keys
        Dim errorResult As RentManagerResult = New RentManagerResult With {
            .Status = rmStatus, .Message = message
        }
        If keys.Count > 0 Then
            For dictionaryIndex As Integer = 0 To keys.Count() - 1
                If results.ContainsKey(keys(dictionaryIndex)) Then
                    results(keys(dictionaryIndex)) = errorResult
                End If
            Next dictionaryIndex
        End If
    End Sub

#Region "Custom Splitter Classes"
    ''' <summary>
    ''' Split parts are written to local files, one per Uri, taken in queue order.
    ''' </summary>
    Private Class CustomSplitter
        Inherits PdfSplitter

        Private ReadOnly _docPaths As Queue(Of Uri)

        Public Sub New(ByRef pdfDocument As PdfDocument, ByRef docPaths As Queue(Of Uri))
            MyBase.New(pdfDocument)
            _docPaths = docPaths
        End Sub

        ''' <summary>
        ''' PdfSplitter asks for one writer per split part, so the queue needs at least as many
        ''' entries as there are parts, or Dequeue throws.
        ''' </summary>
        Protected Overrides Function GetNextPdfWriter(documentPageRange As PageRange) As PdfWriter
            Dim destinationPath As Uri = _docPaths.Dequeue()
            Return New PdfWriter(destinationPath.LocalPath)
        End Function
    End Class

    ''' <summary>
    ''' Writes each split part into memory instead of to disk, pairing each part with the next blob
    ''' save request in the queue.
    ''' </summary>
    Private Class AzureCustomSplitter
        Inherits PdfSplitter

        Private ReadOnly _blobService As IBlobService
        Private ReadOnly _docPaths As Queue(Of SaveBlobStreamRequest)

        Public Sub New(ByRef blobService As IBlobService, pdfDocument As PdfDocument, ByRef docPaths As Queue(Of SaveBlobStreamRequest))
            MyBase.New(pdfDocument)
            ' Clears the close-writer flag on the source document passed to the splitter.
            pdfDocument.SetCloseWriter(False)
            _blobService = blobService
            _docPaths = docPaths
        End Sub

        Protected Overrides Function GetNextPdfWriter(documentPageRange As PageRange) As PdfWriter
            Dim saveBlobStream As SaveBlobStreamRequest = _docPaths.Dequeue()
            Dim destinationStream = New IO.MemoryStream()
            ' The MemoryStream only buffers the part. Nothing is sent to blob storage until the
            ' caller calls PersistAndClose on this writer.
            Return New AzurePdfWriter(destinationStream, _blobService, saveBlobStream)
        End Function
    End Class

#End Region

    ''' <summary>
    ''' The result maps each recipient to a success holding its final file, or to an error with a
    ''' status and message.
    ''' </summary>
    Public Async Function Run(mergeLetters As Boolean) As Task(Of SortedDictionary(Of LetterRecipients, RentManagerResult))
        Dim templatesResults As SortedDictionary(Of LetterRecipients, RentManagerResult)
        ' Default text for zero-page results. A failed merge or count replaces it with that
        ' failure's message, so zero-page entries report the real cause.
        Dim zeroPageCountError = "The uploaded PDF attachment has zero pages."
        If _isMergeFile Then
            Dim prepResult = Await RunSplitMergeFileLetterPrep()
            templatesResults = prepResult

            If mergeLetters Then
                Dim mergeResult = Await SetPageCountAndMergeDownloadedFiles(templatesResults)
                If mergeResult.IsSuccess Then
                    templatesResults.MergeWith(mergeResult.Value, False)
                Else
                    zeroPageCountError = mergeResult.Message
                End If
            Else
                Dim countResult = Await SetPageCount(templatesResults)
                If countResult.IsSuccess Then
                    templatesResults.MergeWith(countResult.Value, False)
                Else
                    zeroPageCountError = countResult.Message
                End If
            End If
        Else
            ' Non-merge letters use FixedLetterGenerator with constraint flag False and the
            ' "working" container. Its results then get the same zero-page check and move below.
            Dim processLetter = New FixedLetterGenerator(_blobService, _transactionId, _fixedLetterAttachmentID, False, _documentDimensionsConstraints, "working", Recipients, _logger)
            templatesResults = Await processLetter.Run(mergeLetters)
        End If
        For Each templateResult In templatesResults
            If templateResult.Value.IsSuccess Then
                ' A success with no pages is turned into a failure with the CollateFile status
                ' instead of being moved.
                If templateResult.Value.Value.PageCount = 0 Then
                    templateResult.Value.IsSuccess = False
                    templateResult.Value.Message = zeroPageCountError
                    templateResult.Value.Status = RentManagerResult.RentManagerStatus.CollateFile
                Else
                    ' The destination is year/month/day/{transactionId}--{file name}, with month
                    ' and day padded to two digits. For example, month 3 and day 7 become "03" and
                    ' "07".
                    Dim fileDef = IO.Path.Combine(_createdOn.Year, _createdOn.Month.ToString("00"), _createdOn.Day.ToString("00"), $"{_transactionId}--{IO.Path.GetFileName(templateResult.Value.Value.Blob)}")
                    Dim updatedFile = New AzureFileDefinition(_targetContainer, fileDef, Nothing, Nothing) With {
                        .FileName = IO.Path.GetFileName(templateResult.Value.Value.Blob),
                        .ContentType = templateResult.Value.Value.ContentType
                    }
                    Await _blobService.MoveAsync(New MoveBlobRequest(templateResult.Value.Value, updatedFile), Threading.CancellationToken.None)
                    ' The result now points at the moved blob rather than the working copy.
                    templateResult.Value.Value = updatedFile
                End If
            End If
        Next
        ' Runs after the loop because the moves above read from the working area. It deletes
        ' everything under the transaction id in "working", including the "_alt" copy and any
        ' parts that were not moved.
        Await _blobService.DeleteAsync(New DeleteAllBlobsInPathRequest("working", _transactionId.ToString()), Threading.CancellationToken.None)
        Return templatesResults
    End Function

    Private Property Recipients As IEnumerable(Of LetterRecipients)

    ''' <summary>
    ''' Every recipient starts mapped to Nothing. Each then gets a success or an error entry, except
    ''' where rescaling throws, since that runs outside the Try and the exception reaches the
    ''' caller.
    ''' </summary>
    Public Async Function RunSplitMergeFileLetterPrep() As Task(Of IDictionary(Of LetterRecipients, RentManagerResult))
        Dim status As RentManagerResult.RentManagerStatus = RentManagerResult.RentManagerStatus.GenerateFile
        Dim TemplateResult = New SortedDictionary(Of LetterRecipients, RentManagerResult)(Recipients.ToDictionary(Of LetterRecipients, LetterRecipients, RentManagerResult)(Function(x) x, Function(y) Nothing))

        Dim attachmentService = New AzureAttachmentHelper(_blobService, AttachmentHelperFileSource.fuzelettersattachment, "NA", _fixedLetterAttachmentID, Threading.CancellationToken.None)
        Dim attachmentMeta As AttachmentMeta = Await attachmentService.GetAttachmentMeta
        Dim fileToSplitPath As AzureFileDefinition = attachmentService.GetAttachmentFilePath(attachmentMeta)
        Dim fileToSplitNewcustompostfix As AzureFileDefinition = Nothing

        ' Existence is checked in the attachment's source location. When the file is missing, no
        ' working copy or rescale is made and the source path itself is used for the split.
        Dim attachmentFileExists As Boolean = Await _blobService.ExistsAsync(New GetBlobRequest(fileToSplitPath.Container, fileToSplitPath.Blob), Threading.CancellationToken.None)
        If fileToSplitPath IsNot Nothing AndAlso attachmentFileExists Then
            ' Later steps run on a transaction-specific copy in "working", which Run deletes at
            ' the end.
            Dim transactionAttachmentService = Await attachmentService.CopyTo(AttachmentHelperFileSource.working, _transactionId)
            attachmentMeta = Await transactionAttachmentService.GetAttachmentMeta
            fileToSplitPath = transactionAttachmentService.GetAttachmentFilePath(attachmentMeta)
            status = RentManagerResult.RentManagerStatus.TweakFile
            ' Rescaling works on a separate "_alt" copy, and the split reads that rescaled copy.
            ' The status reads TweakFile only while that copy and rescale run.
            fileToSplitNewcustompostfix = fileToSplitPath.CloneDefinitionWithPostfix("_alt")
            Await _blobService.CopyAsync(New CopyBlobRequest(fileToSplitPath, fileToSplitNewcustompostfix), Threading.CancellationToken.None)

            Dim scaler As New PdfDocumentRescalingHelper(_blobService, _documentDimensionsConstraints.TargetDocumentDimensions.DocumentWidth, _documentDimensionsConstraints.TargetDocumentDimensions.DocumentHeight, _documentDimensionsConstraints.ResizePermitted)
            Await scaler.Scale(New DownloadBlobRequest(fileToSplitNewcustompostfix), Nothing)
            status = RentManagerResult.RentManagerStatus.GenerateFile
        Else
            fileToSplitNewcustompostfix = fileToSplitPath
        End If

        If fileToSplitNewcustompostfix IsNot Nothing Then
            Try
                Using memStream = New IO.MemoryStream
                    Using downloadStream As DownloadBlobResponse = Await _blobService.DownloadAsync(New DownloadBlobRequest(fileToSplitNewcustompostfix))
                        If downloadStream.Exists Then
                            ' The whole download is buffered in memory and rewound, because
                            ' PdfReader reads from the current position.
                            downloadStream.Content.CopyTo(memStream)
                            memStream.Position = 0
                            Using pdfReader As New PdfReader(memStream)
                                Dim pdfDoc As New PdfDocument(pdfReader)
                                Dim totalPageCount As Integer = pdfDoc.GetNumberOfPages().ToString()
                                ' "/" divides as Double here, so Floor gives whole pages per
                                ' recipient. For example, 12 pages and 4 recipients give 3 pages
                                ' each. With no recipients, the integer Mod below throws
                                ' DivideByZeroException, and the Catch handles it over an empty
                                ' dictionary.
                                Dim pagesToSplit As Double = Math.Floor(totalPageCount / Recipients.Count())
                                'If page count is not even across all recipients, flag an error
                                If totalPageCount Mod Recipients.Count() = 0 Then
                                    ' Save requests are queued in Recipients order and the
                                    ' splitter takes them in page order. The first recipient gets
                                    ' the first run of pages, so with 12 pages and 4 recipients,
                                    ' pages 1 to 3.
                                    Dim paths = New Queue(Of SaveBlobStreamRequest)
                                    For Each recipient In Recipients
                                        paths.Enqueue(New SaveBlobStreamRequest(Nothing, New AzureFileDefinition("working", IO.Path.Combine($"{_transactionId.ToString}", $"{recipient.RecipientID}-{attachmentMeta.FileName}"), Nothing, attachmentMeta.ContentType)))
                                    Next
                                    Dim splitter = New AzureCustomSplitter(_blobService, pdfDoc, paths)
                                    ' Each part is a separate PdfDocument whose AzurePdfWriter
                                    ' holds its pages in memory.
                                    Dim destinationStreams As IList(Of PdfDocument) = splitter.SplitByPageCount(pagesToSplit)
                                    For Each documentStream In destinationStreams
                                        ' The writer is taken before Close so that, once Close has
                                        ' flushed the part into its MemoryStream, PersistAndClose
                                        ' can upload it. Reversing these steps would upload
                                        ' incomplete content.
                                        Dim destinationStream = CType(documentStream.GetWriter(), AzurePdfWriter)
                                        documentStream.Close()
                                        Await destinationStream.PersistAndClose()
                                    Next
                                    For Each recipient In Recipients
                                        ' Rebuilds the same blob path queued for this recipient
                                        ' above, so each result names the part actually written
                                        ' for it.
                                        TemplateResult(recipient) = New RentManagerResult() With {.IsSuccess = True, .Status = status, .Value = New AzureFileDefinition("working", IO.Path.Combine($"{_transactionId.ToString}", $"{recipient.RecipientID}-{attachmentMeta.FileName}"), Nothing, attachmentMeta.ContentType)}
                                    Next
                                Else
                                    ' For example, 10 pages and 4 recipients leave 10 Mod 4 = 2,
                                    ' so no file is split and every recipient gets this error.
                                    AssignErrorToEachRecipient(TemplateResult, status, "Page count mismatch; The number of pages / recipient in the merge file don't balance.")
                                End If
                            End Using
                        Else
                            AssignErrorToEachRecipient(TemplateResult, status, $"Custom letter file not found {fileToSplitNewcustompostfix}.")
                        End If
                    End Using
                End Using
            Catch ex As Exception
                ' Any failure while downloading, reading or splitting marks every recipient with
                ' the exception message and the status current at that moment.
                AssignErrorToEachRecipient(TemplateResult, status, ex.Message)
            End Try
        Else
            AssignErrorToEachRecipient(TemplateResult, status, "Unable to copy merge file attachment to letter.")
        End If
        Return TemplateResult

    End Function


    ''' <summary>
    ''' Delegates page counting and merging of the per-recipient files in "working" to
    ''' AzurePdfMergeHelper, using the transaction id. Run merges the returned dictionary back only
    ''' on success.
    ''' </summary>
    Private Async Function SetPageCountAndMergeDownloadedFiles(runLetterTemplatesResult As SortedDictionary(Of LetterRecipients, RentManagerResult)) As Task(Of PFResult(Of SortedDictionary(Of LetterRecipients, RentManagerResult)))
        Dim pdfMergeHelper As AzurePdfMergeHelper = New AzurePdfMergeHelper(_blobService, "working")
        Return Await pdfMergeHelper.MergePdfFilesAndSetPageCount(runLetterTemplatesResult, _transactionId.ToString)
    End Function

    ''' <summary>
    ''' Counts pages only, without merging. Run uses this when mergeLetters is False.
    ''' </summary>
    Private Async Function SetPageCount(runLetterTemplatesResult As SortedDictionary(Of LetterRecipients, RentManagerResult)) As Task(Of PFResult(Of SortedDictionary(Of LetterRecipients, RentManagerResult)))
        Dim pdfMergeHelper As AzurePdfMergeHelper = New AzurePdfMergeHelper(_blobService, "working")
        Return Await pdfMergeHelper.SetPageCount(runLetterTemplatesResult)
    End Function

End Class
