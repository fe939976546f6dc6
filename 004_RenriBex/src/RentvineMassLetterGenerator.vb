' Builds one letter PDF per recipient for a transaction and returns a result for each recipient.
' Run first sets the working blob folder to the transaction id. RunLetterPrep then fetches each
' distinct letter through the combined letter service, rescales it when the dimension constraints
' require it, and copies it to its own blob for each recipient. A letter that fails at any stage
' is marked unavailable in a cache that later stages share, and all of its recipients get an error
' result. Run then sends those results through the PDF merge helper for page counts and turns any
' successful entry with zero pages into a failure.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports Alvinex.Core
Imports Alvinex.Core.BlobStorage
Imports Alvinex.Core.Models.Common
Imports Alvinex.Core.Models.Utilities.PdfUtilities
Imports Alvinex.Core.Services.Rentvine
Imports Microsoft.Extensions.Logging
Imports Microsoft.Extensions.Logging.Abstractions

Public Class RentvineMassLetterGenerator(Of TLetterRecipient As LetterRecipientBase)
    ''' <summary>
    ''' Names the working blob folder and prefixes every per-recipient file name, so all blobs from
    ''' one run share it.
    ''' </summary>
    Private ReadOnly _transactionId As Guid
    ''' <summary>
    ''' Decides whether each fetched letter is used as-is or copied and rescaled to the target width
    ''' and height.
    ''' </summary>
    Private ReadOnly _documentDimensionsConstraints As DocumentDimensionsConstraints
    Private ReadOnly _targetContainer As String
    Private ReadOnly _blobService As IBlobService
    Private ReadOnly _combinedLetterService As CombinedLetterService


    Private ReadOnly _logger As ILogger
    ''' <summary>
    ''' Only entries that are RentvineMassLetterRecipients are processed; the OfType filters drop
    ''' any other entries.
    ''' </summary>
    Private Property Recipients As IEnumerable(Of TLetterRecipient)
    ''' <summary>
    ''' Set at the start of Run; RunLetterPrep passes it to GetLetter and uses it as the folder for
    ''' recipient copies.
    ''' </summary>
    Private Property WorkingBlobPath As String

    Public Sub New(blobService As IBlobService, combinedLetterService As CombinedLetterService, transactionId As Guid,
                   DocumentDimensionsConstraints As DocumentDimensionsConstraints, targetContainer As String, Recipients As IEnumerable(Of TLetterRecipient),
                   Optional logger As ILogger = Nothing)
        _blobService = blobService
        _combinedLetterService = combinedLetterService
        _transactionId = transactionId
        _documentDimensionsConstraints = DocumentDimensionsConstraints
        _targetContainer = targetContainer
        Me.Recipients = Recipients
        ' Falls back to the no-op logger so later logging calls need no null checks.
        _logger = If(logger, NullLogger.Instance)
    End Sub


    ''' <summary>
    ''' Writes one shared MailFuzeResult to every target recipient, adding the key or overwriting
    ''' it, so changing that object later changes it for all of them. IsSuccess is left at its
    ''' default; only status and message are set. For example, if letter 7 has three recipients, all
    ''' three keys point to the same failure object.
    ''' </summary>
    Private Sub AssignErrorToEachRecipient(ByRef results As SortedDictionary(Of RentvineMassLetterRecipients, MailFuzeResult),
                                           targetRecipients As IEnumerable(Of RentvineMassLetterRecipients),
                                           rmStatus As MailFuzeResult.ProcessStatus, message As String)

        Dim currentRecipients = results.Keys
        Dim insertResult As MailFuzeResult = New MailFuzeResult With {.Status = rmStatus, .Message = message}
        For Each userKey In targetRecipients
            ' TryAdd fails for keys already present, which is normal because results is seeded
            ' with every recipient, so the value is overwritten instead.
            If Not results.TryAdd(userKey, insertResult) Then
                results(userKey) = insertResult
            End If

        Next
    End Sub

    ''' <summary>
    ''' Always succeeds, so the failure branch in Run only matters if this method changes.
    ''' </summary>
    Private Function SetWorkingBlobPath() As CorePFResult
        WorkingBlobPath = _transactionId.ToString
        Return New CorePFResult With {.IsSuccess = True}
    End Function

    Public Async Function Run(mergeLetters As Boolean) As Task(Of SortedDictionary(Of TLetterRecipient, MailFuzeResult))
        Dim workingBlobPathSet = SetWorkingBlobPath()

        If Not workingBlobPathSet.IsSuccess Then
            _logger.LogError(workingBlobPathSet.Message)
            Throw New Exception(workingBlobPathSet.Message)
        End If
        ' Default text for zero-page failures; it is replaced by the helper's message when the
        ' page-count call fails.
        Dim attachmentContainsZeroPagesMessage As String = "The uploaded PDF attachment has zero pages."
        Dim arrangeResults = Await RunLetterPrep()

        Dim readyLetters As SortedDictionary(Of TLetterRecipient, MailFuzeResult) = arrangeResults
        Dim setPageCountResult As CorePFResult(Of SortedDictionary(Of TLetterRecipient, MailFuzeResult))
        If mergeLetters Then
            setPageCountResult = Await SetPageCountAndMergeDownloadedFiles(readyLetters)
        Else
            setPageCountResult = Await SetPageCount(readyLetters)

        End If


        ' On success the page counts are merged into readyLetters; on failure readyLetters keeps
        ' its prep results.
        Dim arrangeAndMergeDictionary As CorePFResult(Of SortedDictionary(Of TLetterRecipient, MailFuzeResult)) = Await SetPageCount(readyLetters)

        If Not arrangeAndMergeDictionary.IsSuccess Then
            attachmentContainsZeroPagesMessage = arrangeAndMergeDictionary.Message

        Else
            readyLetters.MergeWith(arrangeAndMergeDictionary.Value)
        End If
        ' Only entries that are already successful are checked. A recipient whose file reports
        ' PageCount 0 is flipped in place to failed with ZeroPageFiles status.
        For Each kvp In readyLetters
            If kvp.Value.IsSuccess AndAlso kvp.Value.Value.PageCount = 0 Then
                kvp.Value.IsSuccess = False
                kvp.Value.Message = attachmentContainsZeroPagesMessage
                kvp.Value.Status = MailFuzeResult.ProcessStatus.ZeroPageFiles
            End If
        Next
        Return readyLetters
    End Function


    ''' <summary>
    ''' Runs in three stages: fetch, rescale, copy per recipient. The status variable records which
    ''' stage an error came from.
    ''' </summary>
    Private Async Function RunLetterPrep() As Task(Of IDictionary(Of TLetterRecipient, MailFuzeResult))
        ' The subdomain is taken from the first recipient and used for every letter fetch and for
        ' file name matching; it is Nothing when there are no Rentvine recipients.
        Dim subdomain = Recipients.OfType(Of RentvineMassLetterRecipients).FirstOrDefault?.Subdomain
        ' Every recipient is seeded with Nothing, so the final pass can find those that no stage
        ' assigned.
        Dim results As New SortedDictionary(Of RentvineMassLetterRecipients, MailFuzeResult)(Recipients.OfType(Of RentvineMassLetterRecipients).ToDictionary(Function(x) x, Function(y) CType(Nothing, MailFuzeResult)))

        ' Distinct makes each letter get fetched once even when many recipients share it. The
        ' query is deferred and runs again on each loop over it.
        Dim letterIds = Recipients.OfType(Of RentvineMassLetterRecipients).Select(Function(batch) batch.LetterID).Distinct
        Dim aggregatedLetterResults As New SortedDictionary(Of Integer, MailFuzeResult)
        ' Every letter starts as available. A failure in any stage sets it to False, and later
        ' stages skip it.
        Dim letterAvailabilityCache As New SortedDictionary(Of Integer, Boolean)(letterIds.ToDictionary(Function(x) x, Function(y) True))
        Dim status = MailFuzeResult.ProcessStatus.CombinedLetterRetrievalInitiated

        'Get combined letters
        Await letterIds.ForEachAsyncForVbNet(5, Async Function(letterID)
                                                    ' A placeholder entry is added so the key exists
                                                    ' before the service call finishes.
                                                    aggregatedLetterResults.Add(letterID, New MailFuzeResult)
                                                    Dim batchResult = Await _combinedLetterService.GetLetter(_blobService, _targetContainer, WorkingBlobPath, subdomain, letterID)
                                                    If batchResult.IsSuccess Then
                                                        aggregatedLetterResults(letterID) = batchResult.Value
                                                    Else
                                                        ' On a fetch failure, every recipient of this letter
                                                        ' gets the retrieval-initiated status and the
                                                        ' service message.
                                                        Dim targetRecipients = Recipients.OfType(Of RentvineMassLetterRecipients).Where(Function(b) b.LetterID = letterID)
                                                        AssignErrorToEachRecipient(results, targetRecipients, status, $"Unable to retrieve Letter for Letter ID [{letterID}] caused by {batchResult.Message}.")
                                                        letterAvailabilityCache(letterID) = False
                                                    End If
                                                End Function)

        ' Errors from the rescaling stage are recorded with this status.
        status = MailFuzeResult.ProcessStatus.CombinedLetterRetrievalStarted
        For Each letterID In letterIds
            Try
                If Not letterAvailabilityCache(letterID) Then
                    Continue For
                End If
                Dim attachmentResponse As AzureFileDefinition = Nothing

                Dim adjustedAttachment As AzureFileDefinition = Nothing
                ' Only letters that were fetched successfully are considered for rescaling.
                If aggregatedLetterResults(letterID).IsSuccess Then
                    Dim attachmentResult = aggregatedLetterResults(letterID)
                    attachmentResponse = attachmentResult.Value

                    'Scale the docs to an approved format if Virtual Fast will barf over them
                    If Await _blobService.ExistsAsync(New GetBlobRequest(attachmentResponse)) AndAlso attachmentResponse IsNot Nothing Then

                        ' When the constraints report invalid dimensions, the letter is copied to
                        ' a blob with the "_alt" postfix and the copy is rescaled, so the fetched
                        ' original is left as it was.
                        If Not _documentDimensionsConstraints.ValidDocumentDimensions Then
                            adjustedAttachment = attachmentResponse.CloneDefinitionWithPostfix("_alt")

                            Await _blobService.CopyAsync(New CopyBlobRequest(attachmentResponse, adjustedAttachment))

                            Await New PdfDocumentRescalingHelper(_blobService,
                                                                 _documentDimensionsConstraints.TargetDocumentDimensions.DocumentWidth,
                                                                 _documentDimensionsConstraints.TargetDocumentDimensions.DocumentHeight,
                                                                 _documentDimensionsConstraints.ResizePermitted).Scale(New DownloadBlobRequest(adjustedAttachment))

                        Else
                            adjustedAttachment = attachmentResponse
                        End If


                    End If

                    ' Points the letter result at the adjusted file; when the blob did not exist,
                    ' the fetched reference stays.
                    If adjustedAttachment IsNot Nothing Then
                        attachmentResult.Value = adjustedAttachment
                    End If
                End If

            Catch e As Exception
                ' Any exception while checking, copying or scaling fails all recipients of this
                ' letter and marks the letter unavailable.
                Dim targetRecipients = Recipients.OfType(Of RentvineMassLetterRecipients).Where(Function(b) b.LetterID = letterID)
                Dim message As String = $"Exception occurred scaling Letter with Letter ID [{letterID}] caused by {e.Message}."

                AssignErrorToEachRecipient(results, targetRecipients, status, message)
                _logger.LogError(e, message)
                letterAvailabilityCache(letterID) = False
            End Try
        Next


        ' Errors and successes from the per-recipient copy stage are recorded with this status.
        status = MailFuzeResult.ProcessStatus.InitialProcessingComplete
        For Each letterID In letterIds
            If Not letterAvailabilityCache(letterID) Then
                Continue For
            End If
            'For the instances of combined letters, we need to upload the working letters to the vf viewing location.
            Dim batch As String = Path.GetFileName(aggregatedLetterResults(letterID).Value.FileName).Replace("_alt.pdf", ".pdf")
            ' Recipients are matched by the expected "subdomain-letterID.pdf" file name, not by
            ' LetterID directly, so a letter stored under any other name reaches none of its
            ' recipients.
            Dim batches = Recipients.OfType(Of RentvineMassLetterRecipients).Where(Function(r) $"{subdomain}-{r.LetterID}.pdf" = batch).ToList
            For Each recipient In batches
                ' Skips recipients that already failed in an earlier stage.
                If recipient Is Nothing OrElse Not results.ContainsKey(recipient) OrElse (results(recipient) IsNot Nothing AndAlso results(recipient).IsSuccess = False) Then
                    Continue For
                End If
                Try
                    ' The new Guid makes each recipient's copy name unique, even when the same
                    ' recipient appears again or the run is repeated for the same transaction.
                    Dim targetFileName = $"{_transactionId}--{recipient.RecipientID}--{Guid.NewGuid}{Path.GetExtension(aggregatedLetterResults(letterID).Value.FileName)}"
                    Dim targetBlobPath As String = Path.Combine(WorkingBlobPath, targetFileName)
                    Dim targetBlob As New AzureFileDefinition(_targetContainer, targetBlobPath)

                    Await _blobService.CopyAsync(New CopyBlobRequest(aggregatedLetterResults(letterID).Value, targetBlob))

                    ' On success the result holds the recipient's own blob, not the shared letter
                    ' file.
                    results(recipient) = New MailFuzeResult With {.IsSuccess = True, .Status = status, .Value = targetBlob}

                Catch e As Exception
                    ' A failed copy records only the exception message and the stage status;
                    ' IsSuccess stays at its default.
                    results(recipient) = New MailFuzeResult With {.Status = status, .Message = e.Message}

                End Try
            Next

        Next
        Dim pdfProcessErrorMessage = "Unable to process DCC document to letter."

        ' Catches recipients that no stage assigned, for example those whose letter name did not
        ' match the expected pattern, and gives them a generic processing error.
        Dim notExplicitlyAssigned = Recipients.OfType(Of RentvineMassLetterRecipients).Where(Function(r) results.ContainsKey(r) = False OrElse results(r) Is Nothing)

        If notExplicitlyAssigned.Any Then

            AssignErrorToEachRecipient(results, notExplicitlyAssigned, status, pdfProcessErrorMessage)
        End If

        Return results
    End Function


    Private Async Function SetPageCountAndMergeDownloadedFiles(runLetterTemplatesResult As SortedDictionary(Of TLetterRecipient, MailFuzeResult)) As Task(Of CorePFResult(Of SortedDictionary(Of TLetterRecipient, MailFuzeResult)))

        ' Hands the results and the transaction id string to the merge helper, which merges the
        ' files and sets page counts.
        Return Await New AzurePdfMergeHelper(Of TLetterRecipient)(_blobService, _targetContainer).MergePdfFilesAndSetPageCount(runLetterTemplatesResult, _transactionId.ToString)

    End Function

    Private Async Function SetPageCount(runLetterTemplatesResult As SortedDictionary(Of TLetterRecipient, MailFuzeResult)) As Task(Of CorePFResult(Of SortedDictionary(Of TLetterRecipient, MailFuzeResult)))
        ' Asks the merge helper for page counts only, without merging.
        Return Await New AzurePdfMergeHelper(Of TLetterRecipient)(_blobService, _targetContainer).SetPageCount(runLetterTemplatesResult)
    End Function


End Class
