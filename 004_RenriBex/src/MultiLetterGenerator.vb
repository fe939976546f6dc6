' Builds one PDF letter per recipient from an ordered list of letter parts, rendering each part
' for all recipients with a generator chosen by the part's type into the "working" container under
' a folder named by the transaction ID. Run first renders every part and stores its per-recipient
' results under a synthetic key, one per part. It then gathers each real recipient's output from
' every part, merges those outputs into one PDF, and moves it to a dated path in the target
' container unless the target is "preview". Finally it hands all results to a merge helper that
' either combines them into one transaction file or only sets page counts, and deletes the working
' folder. A recipient whose part is missing or failed gets a failed result, and the run carries on
' for the other recipients.
Imports Alvinex.Core.BlobStorage
Imports Alvinex.Core.Models.Common
Imports Alvinex.Core.Models.MailFuze
Imports Alvinex.Core.Models.Utilities
Imports Alvinex.Core.Services
Imports Alvinex.Core.Services.Rentvine
Imports Microsoft.Extensions.Logging
Imports Microsoft.Extensions.Logging.Abstractions

''' <summary>
''' TLetterRecipient needs the New constraint because Run creates instances of it, which serve only
''' as keys that stand for letter parts.
''' </summary>
Public Class MultiLetterGenerator(Of TLetterRecipient As {LetterRecipientBase, New})

    Private _rentManagerRestURL As String
    Private _apiToken As String
    ''' <summary>
    ''' Names the working blob folder, the file name of the combined transaction PDF, and the folder
    ''' deleted at the end of Run.
    ''' </summary>
    Private _transactionID As Guid
    Private _logger As ILogger
    ''' <summary>
    ''' Enumerated several times in Run (Count, Where and For Each), so a lazily evaluated sequence
    ''' is re-evaluated on each pass.
    ''' </summary>
    Private _letterParts As IEnumerable(Of LetterPart) = Nothing
    Private ReadOnly _documentDimensionsConstraints As PdfUtilities.DocumentDimensionsConstraints
    Private ReadOnly _createdOn As DateTime
    Private ReadOnly _batchSize As Integer
    Private ReadOnly _maxDegreeOfParallelism As Integer
    Private ReadOnly _documentNeedsTweaks As Boolean
    Private ReadOnly _blobService As IBlobService
    Private ReadOnly _targetContainer As String
    Private ReadOnly _dccDocumentService As ManageAmerica.DccDocumentService
    Private ReadOnly _rentvineCombinedLetterService As CombinedLetterService

    ''' <summary>
    ''' Uses a batch size of 25 and a maximum degree of parallelism of 5 for the Rent Manager
    ''' generators.
    ''' </summary>
    Public Sub New(blobService As IBlobService, dccDocumentService As ManageAmerica.DccDocumentService, rentManagerRestURL As String, apiToken As String, transactionID As Guid, letterParts As IEnumerable(Of LetterPart), documentDimensionsConstraints As PdfUtilities.DocumentDimensionsConstraints, targetContainer As String, createdOn As DateTime, Recipients As IEnumerable(Of TLetterRecipient), Optional logger As ILogger = Nothing, Optional rentvineCombinedLetterService As CombinedLetterService = Nothing)
        Me.New(blobService, dccDocumentService, rentManagerRestURL, apiToken, transactionID, letterParts, documentDimensionsConstraints, targetContainer, createdOn, Recipients, 25, 5, logger, rentvineCombinedLetterService)
    End Sub
    Public Sub New(blobService As IBlobService, dccDocumentService As ManageAmerica.DccDocumentService, rentManagerRestURL As String, apiToken As String, transactionID As Guid, letterParts As IEnumerable(Of LetterPart), documentDimensionsConstraints As PdfUtilities.DocumentDimensionsConstraints, targetContainer As String, createdOn As DateTime, Recipients As IEnumerable(Of TLetterRecipient), batchSize As Integer, maxDegreeOfParallelism As Integer, Optional logger As ILogger = Nothing, Optional rentvineCombinedLetterService As CombinedLetterService = Nothing)
        _blobService = blobService
        _dccDocumentService = dccDocumentService
        _rentManagerRestURL = rentManagerRestURL
        _apiToken = apiToken
        _transactionID = transactionID
        _letterParts = letterParts
        _documentDimensionsConstraints = documentDimensionsConstraints
        _targetContainer = targetContainer
        _createdOn = createdOn
        Me.Recipients = Recipients
        _batchSize = batchSize
        _maxDegreeOfParallelism = maxDegreeOfParallelism
        ' Falls back to a no-op logger so later LogError calls need no null checks.
        _logger = If(logger, NullLogger.Instance)
        _rentvineCombinedLetterService = rentvineCombinedLetterService
    End Sub

    Private Property Recipients As IEnumerable(Of TLetterRecipient)

    Private Property WorkingBlobPath As String
    ''' <summary>
    ''' Always reports success, so the failure branch in Run is reached only if this method changes.
    ''' </summary>
    Private Function SetWorkingBlobPath() As CorePFResult
        WorkingBlobPath = _transactionID.ToString()
        Return New CorePFResult With {.IsSuccess = True}
    End Function

    ''' <summary>
    ''' Returns one result per entry in Recipients. mergeLetters decides whether the final step
    ''' combines all letters or only sets page counts, and pageCountOptions is applied to each
    ''' recipient's merged letter.
    ''' </summary>
    Public Async Function Run(mergeLetters As Boolean, pageCountOptions As EnsureEvenPageCountOptions, Optional cancelToken As Threading.CancellationToken? = Nothing) As Task(Of SortedDictionary(Of TLetterRecipient, MailFuzeResult))
        ' This token is used only for the blob moves. Generators, merges and cleanup run without
        ' it.
        Dim localCanToken = If(cancelToken, Threading.CancellationToken.None)

        ' The outer key is the synthetic recipient made for a letter part. The inner dictionary
        ' maps each real recipient to that part's output.
        Dim letterResulstDict As New SortedList(Of TLetterRecipient, SortedDictionary(Of TLetterRecipient, MailFuzeResult))
        Dim setWorkingBlobPathResult = SetWorkingBlobPath()
        If Not setWorkingBlobPathResult.IsSuccess Then
            _logger.LogError(setWorkingBlobPathResult.Message)
            Throw New Exception(setWorkingBlobPathResult.Message)
        End If
        ' Makes one key per letter part with a fresh Guid. The Guids are sorted before assignment,
        ' so the i-th part gets the i-th smallest ID, and collections that order keys by that ID
        ' keep the parts in their original order.
        Dim recipientIDs = Enumerable.Range(0, _letterParts.Count) _
    .Select(Function(x) Guid.NewGuid()) _
    .OrderBy(Function(x) x) _
    .Select(Function(x) New TLetterRecipient With {.RecipientID = x}).ToArray

        'If letterPart.IsCurrentStageLetter() then we need to look through unpaid charges to determine which letters to run.
        'We are already looping through LetterParts and LetterParts has a blank template if we are picking up unpaid charges.
        Dim LetterParts = _letterParts.Where(Function(p) Not p.IsCurrentStageLetter()).ToList
        Dim LetterPartsWithDynamicTemplate = _letterParts.Where(Function(p) p.IsCurrentStageLetter()).ToList
        ' Only recipients of the extended Rent Manager type that carry a current stage template
        ' take part in current-stage letters. Recipients without one end up with no output for
        ' such a part.
        Dim stageRecipients = Me.Recipients.OfType(Of RentManagerExtendedLetterRecipients).Where(Function(r) r.RecipientInfo.CurrentStageTemplateID.HasValue)
        Dim templateGroups = stageRecipients.GroupBy(Function(r) r.RecipientInfo.CurrentStageTemplateID.Value).ToDictionary(Function(g) g.Key, Function(g) g.ToList)

        ' Looks up each distinct template's type once, before the part loop, instead of once per
        ' recipient group.
        Dim currentStageLetterTypeDict As New Dictionary(Of Integer, String)
        For Each templateID In templateGroups.Keys
            Dim templateType = Letters.GetLetterTemplateType(_rentManagerRestURL, _apiToken, templateID)
            currentStageLetterTypeDict.Add(templateID, templateType)
        Next

        ' Advances in step with the For Each, so part i is always stored under recipientIDs(i).
        Dim i = 0
        For Each letterPart In _letterParts
            Dim runLetterTemplatesResult As SortedDictionary(Of TLetterRecipient, MailFuzeResult) = Nothing
            Select Case letterPart.Type
                Case LetterPartType.RentManager
                    ' A current-stage part renders each template group separately for its own
                    ' recipients, then pools the outputs. Any other Rent Manager part renders one
                    ' fixed template for all recipients.
                    If letterPart.IsCurrentStageLetter Then
                        'takes care of user specified Letter parts (used to be the entire letter generation)
                        For Each templateID In templateGroups.Keys
                            Dim currentStageRecipients = templateGroups(templateID)
                            ' Every key of templateGroups was added to the dictionary above, so
                            ' the empty-string fallback is not reached here.
                            Dim currentStageLetterType = If(currentStageLetterTypeDict.ContainsKey(templateID), currentStageLetterTypeDict(templateID), String.Empty)
                            Dim runLetterTemplateWorkflowResult As SortedDictionary(Of TLetterRecipient, MailFuzeResult) = Await (New RentManagerLetterGenerator(Of TLetterRecipient)(_blobService, _rentManagerRestURL, _apiToken, _transactionID, templateID, _documentDimensionsConstraints, New AzureFileDefinition("working", WorkingBlobPath, Nothing, Nothing), "working", _targetContainer, currentStageRecipients, _batchSize, _maxDegreeOfParallelism, _logger, currentStageLetterType)).Run(False)

                            ' Created lazily. If no recipient has a stage template the result
                            ' stays Nothing, and every recipient later fails with the "missing
                            ' results" message.
                            If runLetterTemplatesResult Is Nothing Then
                                runLetterTemplatesResult = New SortedDictionary(Of TLetterRecipient, MailFuzeResult)
                            End If
                            ' Add throws if the same recipient comes back from two template
                            ' groups. The groups come from GroupBy, so they do not share
                            ' recipients.
                            For Each result In runLetterTemplateWorkflowResult
                                runLetterTemplatesResult.Add(result.Key, result.Value)
                            Next
                        Next
                    Else
                        'Get Letter Type for letter Template -- Note Letter Type can be Charges, Statements, or Notes
                        Dim letterType = Letters.GetLetterTemplateType(_rentManagerRestURL, _apiToken, letterPart.LetterTemplate)
                        ' The template type is fetched per part here and passed through so the
                        ' generator knows whether it is producing charges, statements or notes.
                        Dim runLetterTemplateWorkflowResult As SortedDictionary(Of TLetterRecipient, MailFuzeResult) = Await (New RentManagerLetterGenerator(Of TLetterRecipient)(_blobService, _rentManagerRestURL, _apiToken, _transactionID, letterPart.LetterTemplate, _documentDimensionsConstraints, New AzureFileDefinition("working", WorkingBlobPath, Nothing, Nothing), "working", _targetContainer, Recipients, _batchSize, _maxDegreeOfParallelism, _logger, letterType)).Run(False)
                        runLetterTemplatesResult = New SortedDictionary(Of TLetterRecipient, MailFuzeResult)
                        For Each result In runLetterTemplateWorkflowResult
                            runLetterTemplatesResult.Add(result.Key, result.Value)
                        Next
                    End If
                Case LetterPartType.RentManagerStatement
                    ' The statement generator takes its date range, comment and display flags from
                    ' the letter part itself.
                    Dim runLetterTemplateWorkflowResult As SortedDictionary(Of TLetterRecipient, MailFuzeResult) = Await (New RentManagerStatementGenerator(Of TLetterRecipient)(_blobService, _rentManagerRestURL, _apiToken, _transactionID, letterPart.LetterTemplate, letterPart.StartDate, letterPart.EndDate, letterPart.Comment, letterPart.ShowUnpostedPerDayLateFeesToDay, letterPart.ShowDailyInterestLoans, letterPart.ShowMeterReadingsAndUsage, letterPart.ShowCalculationDetailsMUPlus, _documentDimensionsConstraints, New AzureFileDefinition("working", WorkingBlobPath, Nothing, Nothing), "working", _targetContainer, Recipients, _batchSize, _maxDegreeOfParallelism, _logger)).Run(False)
                    runLetterTemplatesResult = New SortedDictionary(Of TLetterRecipient, MailFuzeResult)
                    For Each result In runLetterTemplateWorkflowResult
                        runLetterTemplatesResult.Add(result.Key, result.Value)
                    Next
                Case LetterPartType.FixedLetter, LetterPartType.MergeFile
                    ' Fixed letters and merge files share one generator, and IsMergeFile tells it
                    ' which kind it is handling.
                    Dim runLetterTemplateWorkflowResult As SortedDictionary(Of TLetterRecipient, MailFuzeResult) = Await (New FixedLetterGenerator(Of TLetterRecipient)(_blobService, _transactionID, letterPart.FixedFileId, letterPart.IsMergeFile, _documentDimensionsConstraints, "working", Recipients, _logger)).Run(False)
                    runLetterTemplatesResult = New SortedDictionary(Of TLetterRecipient, MailFuzeResult)
                    For Each result In runLetterTemplateWorkflowResult
                        runLetterTemplatesResult.Add(result.Key, result.Value)
                    Next
                Case LetterPartType.OtherLetters
                    Dim runLetterTemplateWorkflowResult As SortedDictionary(Of TLetterRecipient, MailFuzeResult) = Await (New AddressWizardLetterGenerator(Of TLetterRecipient)(_blobService, _transactionID, letterPart.FixedFileId, letterPart.AddressWizardPageOption, _documentDimensionsConstraints, "working", Recipients, _logger)).Run(False)
                    runLetterTemplatesResult = New SortedDictionary(Of TLetterRecipient, MailFuzeResult)
                    For Each result In runLetterTemplateWorkflowResult
                        runLetterTemplatesResult.Add(result.Key, result.Value)
                    Next
                Case LetterPartType.ManageAmerica
                    ' Unlike most branches, the ManageAmerica and Rentvine generators are passed
                    ' Nothing instead of the logger.
                    Dim runLetterTemplateWorkflowResult As SortedDictionary(Of TLetterRecipient, MailFuzeResult) = Await (New ManageAmericaLetterGenerator(Of TLetterRecipient)(_blobService, _dccDocumentService, _transactionID, _documentDimensionsConstraints, "working", Recipients, Nothing)).Run(False)
                    runLetterTemplatesResult = New SortedDictionary(Of TLetterRecipient, MailFuzeResult)
                    For Each result In runLetterTemplateWorkflowResult
                        runLetterTemplatesResult.Add(result.Key, result.Value)
                    Next
                Case LetterPartType.Rentvine        ' must be the first letter part that runs iow if its present it must be the first in line order
                    Dim runLetterTemplateWorkflowResult As SortedDictionary(Of TLetterRecipient, MailFuzeResult) = Await (New RentvineMassLetterGenerator(Of TLetterRecipient)(_blobService, _rentvineCombinedLetterService, _transactionID, _documentDimensionsConstraints, "working", Recipients, Nothing)).Run(False)
                    runLetterTemplatesResult = New SortedDictionary(Of TLetterRecipient, MailFuzeResult)
                    For Each result In runLetterTemplateWorkflowResult
                        runLetterTemplatesResult.Add(result.Key, result.Value)
                    Next
                ' Throwing here ends Run before any recipient is processed, and the working-folder
                ' cleanup at the end of Run is not reached.
                Case Else
                    Dim msg = $"Unsupported Mailing Part Type [{letterPart.Type}] in MultiLetterGenerator."
                    _logger.LogError(msg)
                    Throw New Exception(msg)
            End Select
            ' Every part is stored even if its result is Nothing, so later lookups can tell a part
            ' with no output from a part that lacks one recipient.
            letterResulstDict.Add(recipientIDs(i), runLetterTemplatesResult)
            i += 1
        Next

        ' Per-recipient merges read from and write to the working container. The final merge below
        ' uses the target container.
        Dim azurePdfMergeHelper As New AzurePdfMergeHelper(Of TLetterRecipient)(_blobService, "working")

        Dim setBlobPaths = True
        ' Preview letters stay in the working container instead of being moved to a dated
        ' location.
        If _targetContainer = "preview" Then
            setBlobPaths = False
        End If

        ' Gets exactly one entry per recipient, whether it succeeded or failed.
        Dim finalLetterResults As New SortedDictionary(Of TLetterRecipient, MailFuzeResult)
        For Each recipient In Recipients
            Dim loopLetterResults As New SortedDictionary(Of TLetterRecipient, MailFuzeResult)

            'Create the result for this recipients
            'All operations after this, success status will be set on this object using as a [Transactional View] starting with success.
            Dim runLetterTemplateWorkflowResult = New MailFuzeResult() With {.IsSuccess = True, .Status = MailFuzeResult.ProcessStatus.CompletedMailFuzeProcess}

            'For each recipient, Loop through the letter results to create a filtered result FOR EACH recipient, if there are no letter parts, return empty.
            If Not letterResulstDict.Any Then
                runLetterTemplateWorkflowResult.Message = $"No letter parts for [{recipient.FullNameWithComma}]"
                runLetterTemplateWorkflowResult.IsSuccess = False
            Else
                ' Walks the parts in key order and stops at the first problem, so a failed
                ' recipient's message describes only the first missing or failed part.
                For Each recipientID In recipientIDs
                    'Get Letter Sent To recipient.
                    Dim recipientLettersSections As SortedDictionary(Of TLetterRecipient, MailFuzeResult) = Nothing
                    Dim sendToLetterResult As MailFuzeResult = Nothing

                    ' Covers a part whose generator produced no dictionary, such as a
                    ' current-stage part with no template groups.
                    If letterResulstDict Is Nothing OrElse Not letterResulstDict.TryGetValue(recipientID, recipientLettersSections) OrElse recipientLettersSections Is Nothing Then
                        runLetterTemplateWorkflowResult.Message = $"A letter part is missing results for [{recipient.FullNameWithComma}]"
                        runLetterTemplateWorkflowResult.IsSuccess = False
                        Exit For
                    End If

                    ' Covers a recipient the part did not render, for example a recipient with no
                    ' stage template in a current-stage part.
                    If recipientLettersSections Is Nothing OrElse Not recipientLettersSections.TryGetValue(recipient, sendToLetterResult) OrElse sendToLetterResult Is Nothing Then
                        runLetterTemplateWorkflowResult.Message = $"A letter part was missing for [{recipient.FullNameWithComma}]"
                        runLetterTemplateWorkflowResult.IsSuccess = False
                        Exit For
                    End If

                    ' Copies the part's own message and status so the caller sees why that part
                    ' failed, not a generic error.
                    If Not sendToLetterResult.IsSuccess Then
                        runLetterTemplateWorkflowResult.Message = sendToLetterResult.Message
                        runLetterTemplateWorkflowResult.Status = sendToLetterResult.Status
                        runLetterTemplateWorkflowResult.IsSuccess = False
                        Exit For
                    End If

                    ' Keyed by the part ID rather than the recipient, so the dictionary holds this
                    ' recipient's sections in part order, ready to merge.
                    loopLetterResults.Add(recipientID, sendToLetterResult)
                Next
            End If

            If runLetterTemplateWorkflowResult.IsSuccess Then

                'Merge the letter parts into a single results.
                Dim loopLetterName = $"{recipient.RecipientID}.pdf"
                ' For example, transaction folder T and recipient ID R give the working blob
                ' "T/R.pdf".
                Dim mergeWorkingBlobPath As String = System.IO.Path.Combine(Me.WorkingBlobPath, loopLetterName)
                ' Applies pageCountOptions to the merged letter. A merge failure marks only this
                ' recipient as failed and moves on to the next one.
                Dim azurePdfMergeHelperResult = Await azurePdfMergeHelper.MergePdfFilesAndSetPageCount(loopLetterResults, mergeWorkingBlobPath, Nothing, pageCountOptions)
                If Not azurePdfMergeHelperResult.IsSuccess Then
                    runLetterTemplateWorkflowResult.IsSuccess = False
                    runLetterTemplateWorkflowResult.Message = $"Could not merge letter parts or get page count caused by {azurePdfMergeHelperResult.Message}"
                    finalLetterResults.Add(recipient, runLetterTemplateWorkflowResult)
                    Continue For
                End If

                'Move to Correct Container with Blob Path
                Dim sourceLetterFile = New AzureFileDefinition("working", mergeWorkingBlobPath, Nothing, Nothing) With {.FileName = loopLetterName, .ContentType = "application/pdf"}
                If setBlobPaths Then

                    'Move the Blob from working to the propper location
                    Dim moveToOutputBlobPath As String = System.IO.Path.Combine(_createdOn.Year, _createdOn.Month.ToString("00"), _createdOn.Day.ToString("00"), loopLetterName)
                    Dim letterFile = New AzureFileDefinition(_targetContainer, moveToOutputBlobPath, Nothing, Nothing) With {.FileName = loopLetterName, .ContentType = sourceLetterFile.ContentType}
                    ' Once the move is done, the merged file is no longer in the working folder.
                    Await _blobService.MoveAsync(New MoveBlobRequest(sourceLetterFile, letterFile), localCanToken)

                    'Set the File Object to Return.
                    sourceLetterFile = letterFile

                End If
                runLetterTemplateWorkflowResult.Value = sourceLetterFile
                ' The reported page count is the sum of the parts' counts, so parts of 2 and 3
                ' pages give 5.
                runLetterTemplateWorkflowResult.Value.PageCount = loopLetterResults.Sum(Function(part) part.Value.Value.PageCount)

                'Add the successful result to the merged letter results set.
                finalLetterResults.Add(recipient, runLetterTemplateWorkflowResult)
            Else
                'Only Merge Successful Outputs
                finalLetterResults.Add(recipient, runLetterTemplateWorkflowResult)
                Continue For

            End If
        Next

        Dim setPageCountOrMergeDownloadedResult As CorePFResult(Of SortedDictionary(Of TLetterRecipient, MailFuzeResult))
        ' Both paths use a merge helper bound to the target container rather than the working one.
        If mergeLetters Then
            setPageCountOrMergeDownloadedResult = Await SetPageCountAndMergeDownloadedFiles(finalLetterResults)
        Else
            setPageCountOrMergeDownloadedResult = Await SetPageCount(finalLetterResults)
        End If

        ' On failure, the per-recipient results are returned unchanged. The working-folder cleanup
        ' that follows runs with no cancellation token, so a cancel request cannot skip it.
        If setPageCountOrMergeDownloadedResult.IsSuccess Then finalLetterResults.MergeWith(setPageCountOrMergeDownloadedResult.Value, False)

        'Cleanup Blob Container
        Await _blobService.DeleteAsync(New DeleteAllBlobsInPathRequest("working", _transactionID.ToString()), Threading.CancellationToken.None)

        Return finalLetterResults
    End Function

    ''' <summary>
    ''' Combines all results into a file named after the transaction. In preview with local storage,
    ''' an output path under the local working folder is also passed.
    ''' </summary>
    Private Async Function SetPageCountAndMergeDownloadedFiles(runLetterTemplatesResult As SortedDictionary(Of TLetterRecipient, MailFuzeResult)) As Task(Of CorePFResult(Of SortedDictionary(Of TLetterRecipient, MailFuzeResult)))
        'Azure Merge Helper
        Dim azurePdfMergeHelper As New AzurePdfMergeHelper(Of TLetterRecipient)(_blobService, _targetContainer)
        Dim OutputPath As String = Nothing
        ' The temporary file name carries a fresh Guid, so repeated preview runs for the same
        ' transaction do not write to the same path.
        If _targetContainer = "preview" AndAlso _blobService.GetLocalFileStorageDirectoryPath IsNot Nothing Then OutputPath = IO.Path.Combine(_blobService.GetLocalFileStorageDirectoryPath, "working", _transactionID.ToString, $"tmp-{Guid.NewGuid}.pdf")
        Dim mergeAllFilesAndSetPageCountResult = Await azurePdfMergeHelper.MergePdfFilesAndSetPageCount(runLetterTemplatesResult, $"{_transactionID}.pdf", OutputPath, Nothing)
        Return mergeAllFilesAndSetPageCountResult
    End Function
    ''' <summary>
    ''' Updates page counts on the results without producing a combined file.
    ''' </summary>
    Private Async Function SetPageCount(runLetterTemplatesResult As SortedDictionary(Of TLetterRecipient, MailFuzeResult)) As Task(Of CorePFResult(Of SortedDictionary(Of TLetterRecipient, MailFuzeResult)))
        'Azure Merge Helper
        Dim azurePdfMergeHelper As New AzurePdfMergeHelper(Of TLetterRecipient)(_blobService, _targetContainer)
        Dim setPageCountResult = Await azurePdfMergeHelper.SetPageCount(runLetterTemplatesResult)
        Return setPageCountResult
    End Function

End Class
