' Turns a set of recipients into per-recipient letter files in blob storage and reports one result
' per recipient. Run first sets a working folder named after the transaction id. It then calls
' RunDccBatchLetterPrep, which gets each batch's documents, rescales them when the dimension
' constraints call for it, and copies each document to a uniquely named blob for its recipient. A
' PDF helper then counts pages, and optionally merges the files. Any result still marked
' successful with zero pages is turned into an error. Failures never throw past Run; they are
' recorded on the affected recipients' results.
Imports System.IO
Imports Microsoft.Extensions.Logging
Imports Microsoft.Extensions.Logging.Abstractions
Imports Alvinex.Core
Imports Alvinex.Core.BlobStorage
Imports Alvinex.Core.Models.Utilities.PdfUtilities


''' <summary>
''' Handles prep for large batch letters.
'''
''' Each provided recipient entity is already linked to a distinct letter to be created,
''' with associated content in blob storage.
''' </summary>
Public Class ManageAmericaLetterGenerator(Of TLetterRecipient As LetterRecipientBase)

    ''' <summary>
    ''' Used as the working folder name, as part of each copied file name, and as the merge key.
    ''' </summary>
    Private ReadOnly _transactionId As Guid
    ''' <summary>
    ''' Decides whether documents need rescaling, and gives the target width, height and whether
    ''' resizing is permitted.
    ''' </summary>
    Private ReadOnly _documentDimensionsConstraints As DocumentDimensionsConstraints
    Private ReadOnly _targetContainer As String
    Private ReadOnly _blobService As IBlobService
    Private ReadOnly _dccDocumentService As Alvinex.Core.Services.ManageAmerica.DccDocumentService
    Private ReadOnly _logger As ILogger

    Public Sub New(blobService As IBlobService,
                   dccDocumentService As Alvinex.Core.Services.ManageAmerica.DccDocumentService,
                   transactionId As Guid,
                   DocumentDimensionsConstraints As DocumentDimensionsConstraints,
                   targetContainer As String,
                   Recipients As IEnumerable(Of TLetterRecipient),
                   Optional logger As ILogger = Nothing)

        Me._blobService = blobService
        _dccDocumentService = dccDocumentService
        Me._transactionId = transactionId
        Me._documentDimensionsConstraints = DocumentDimensionsConstraints
        Me._targetContainer = targetContainer
        Me.Recipients = Recipients
        ' A null logger is replaced with NullLogger.Instance, so later logging calls need no null
        ' checks.
        Me._logger = If(logger, NullLogger.Instance)
    End Sub

    Private Property Recipients As IEnumerable(Of TLetterRecipient)
    ''' <summary>
    ''' Set by SetWorkingBlobPath before any batch work, because both document retrieval and the
    ''' per-recipient copies are placed under this folder.
    ''' </summary>
    Private Property WorkingBlobPath As String

    ''' <summary>
    ''' Adds or overwrites the entry for each target recipient, so it works whether or not the
    ''' recipient was already keyed. Every target shares the single errorResult instance created
    ''' here, so changing one entry later changes them all.
    ''' </summary>
    Private Sub AssignErrorToEachRecipient(
            ByRef results As SortedDictionary(Of DccLetterRecipients, Alvinex.Core.Models.Common.MailFuzeResult),
                                           targetRecipients As IEnumerable(Of DccLetterRecipients),
                                           rmStatus As Alvinex.Core.Models.Common.MailFuzeResult.ProcessStatus,
                                           message As String
                                           )
        Dim keys = results.Keys
        Dim errorResult As New Alvinex.Core.Models.Common.MailFuzeResult() With {.Status = rmStatus, .Message = message}
        For Each recipient In targetRecipients
            If Not results.TryAdd(recipient, errorResult) Then
                results(recipient) = errorResult
            End If
        Next
    End Sub

    Private Function SetWorkingBlobPath() As Alvinex.Core.Models.Common.CorePFResult


        ' The working folder is the transaction id as text, so all blobs of one run share one
        ' prefix.
        WorkingBlobPath = _transactionId.ToString

        Return New Alvinex.Core.Models.Common.CorePFResult() With {
                .IsSuccess = True
                }
    End Function
    ''' <summary>
    '''   "Runs" the PF process
    ''' </summary>
    ''' <param name="mergeLetters">true when letters to be merged for each batch</param>
    ''' <returns>Results, keyed by the recipient for each correspondence created</returns>
    ''' <remarks>Results contain the file definition of the correspondence, retained in storage</remarks>
    Public Async Function Run(mergeLetters As Boolean) As Task(Of SortedDictionary(Of TLetterRecipient, Alvinex.Core.Models.Common.MailFuzeResult))
        Dim setWorkingBlobPathResult = SetWorkingBlobPath()
        If Not setWorkingBlobPathResult.IsSuccess Then
            _logger.LogError(setWorkingBlobPathResult.Message)
            Throw New Exception(setWorkingBlobPathResult.Message)
        End If

        ' Default message for zero-page letters. It is replaced by the helper's own message when
        ' page counting or merging fails.
        Dim errorFollowupMessage As String = "The uploaded PDF attachment has zero pages."

        ' loop through batchwise and make letters
        Dim runLetterTemplatesResult = Await RunDccBatchLetterPrep()



        Dim runLetterTemplatesResultToMerge As SortedDictionary(Of TLetterRecipient, Alvinex.Core.Models.Common.MailFuzeResult) = runLetterTemplatesResult


        Dim mergeDownloadedLetterTemplatesResult As Alvinex.Core.Models.Common.CorePFResult(Of SortedDictionary(Of TLetterRecipient, Alvinex.Core.Models.Common.MailFuzeResult)) = Nothing

        ' merge letters
        If mergeLetters Then
            ' Both branches return a result wrapping a dictionary keyed by the same recipients, so
            ' the handling after the branch does not depend on mergeLetters.
            mergeDownloadedLetterTemplatesResult = Await Me.SetPageCountAndMergeDownloadedFiles(runLetterTemplatesResultToMerge)
        Else
            mergeDownloadedLetterTemplatesResult = Await SetPageCount(runLetterTemplatesResultToMerge)
        End If
        If Not mergeDownloadedLetterTemplatesResult.IsSuccess Then
            errorFollowupMessage = mergeDownloadedLetterTemplatesResult.Message
        Else
            ' Only a successful helper result is folded back through MergeWith. On failure the
            ' prep results are kept unchanged, and its message is used below.
            runLetterTemplatesResultToMerge.MergeWith(mergeDownloadedLetterTemplatesResult.Value)
        End If
        ' mark successful results without pages as errors.
        For Each ltr As KeyValuePair(Of TLetterRecipient, Alvinex.Core.Models.Common.MailFuzeResult) In runLetterTemplatesResultToMerge

            ' Example: a recipient whose copy succeeded but whose file reports PageCount 0 becomes
            ' a NotificationError. Its message is the helper's failure message if the helper
            ' failed, or the zero-pages text otherwise. Results that are already errors are left
            ' as they are.
            If ltr.Value.IsSuccess AndAlso ltr.Value.Value.PageCount = 0 Then
                ltr.Value.IsSuccess = False
                ltr.Value.Message = errorFollowupMessage
                ltr.Value.Status = Alvinex.Core.Models.Common.MailFuzeResult.ProcessStatus.NotificationError
            End If

        Next
        Return runLetterTemplatesResultToMerge
    End Function


    Private Async Function RunDccBatchLetterPrep() As Task(Of IDictionary(Of TLetterRecipient, Alvinex.Core.Models.Common.MailFuzeResult))

        ' The company id is taken from the first recipient only. File matching below assumes every
        ' recipient's documents are named with this one id. With no recipients it is Nothing and
        ' no batches exist.
        Dim companyId As String = Recipients.OfType(Of DccLetterRecipients)().FirstOrDefault()?.CompanyId

        ' Every recipient starts with a Nothing result. A recipient that still has Nothing at the
        ' end is reported as not processed.
        Dim batchLetterResults = New SortedDictionary(Of DccLetterRecipients, Alvinex.Core.Models.Common.MailFuzeResult)(Recipients.OfType(Of DccLetterRecipients)().ToDictionary(Function(x) x, Function(y) CType(Nothing, Alvinex.Core.Models.Common.MailFuzeResult)))
        Dim batches = Recipients.OfType(Of DccLetterRecipients)().Select(Function(batch) batch.BatchId).Distinct
        Dim batchCanPerformSuccess = New SortedDictionary(Of Integer, List(Of Alvinex.Core.Models.Common.MailFuzeResult))
        ' Each batch starts as found. It is set to False when retrieval fails or scaling throws,
        ' and false batches are skipped in the copy step.
        Dim batchDocumentsFound = New SortedDictionary(Of Integer, Boolean)(batches.ToDictionary(Function(x) x, Function(y) True))
        ' currentFuzeProcessStatus records the stage. Any error recorded is stamped with the stage
        ' in which it happened.
        Dim currentFuzeProcessStatus As Alvinex.Core.Models.Common.MailFuzeResult.ProcessStatus = Alvinex.Core.Models.Common.MailFuzeResult.ProcessStatus.BeginFuzeData
        ' get documents from blob storage
        Await batches.ForEachAsyncForVbNet(5,
                          Async Function(batchId)
                              ' A list is created for every batch before retrieval, so the scaling
                              ' and copy loops can index batchCanPerformSuccess without a missing
                              ' key.
                              batchCanPerformSuccess.Add(batchId, New List(Of Alvinex.Core.Models.Common.MailFuzeResult))
                              Dim scaleResults = Await Me._dccDocumentService.GetAllDocumentsInBatch(Me._blobService, _targetContainer, Me.WorkingBlobPath, batchId)
                              If scaleResults.IsSuccess Then
                                  batchCanPerformSuccess(batchId).AddRange(scaleResults.Value)
                              Else
                                  ' all recipients will have the same message
                                  Dim targetRecipients = Recipients.OfType(Of DccLetterRecipients)().Where(Function(b) b.BatchId = batchId)
                                  ' A retrieval failure marks every recipient in that batch with
                                  ' the same message, at the BeginFuzeData stage.
                                  AssignErrorToEachRecipient(batchLetterResults, targetRecipients, currentFuzeProcessStatus, $"Unable to retrieve DCC documents for Batch ID [{batchId}] caused by {scaleResults.Message}.")
                                  batchDocumentsFound(batchId) = False
                              End If
                          End Function)


        currentFuzeProcessStatus = Alvinex.Core.Models.Common.MailFuzeResult.ProcessStatus.GeneratLetter

        ' scale documents
        For Each batchId In batches
            Try
                If batchDocumentsFound(batchId) Then
                    Await batchCanPerformSuccess(batchId).ForEachAsyncForVbNet(5,
                                       Async Function(result)
                                           Dim sourceAzureFileDef As AzureFileDefinition = Nothing
                                           Dim targetAzureFileDef As AzureFileDefinition = Nothing

                                           ' Only successful document results are touched. If the
                                           ' blob does not exist, targetAzureFileDef stays Nothing
                                           ' and result.Value keeps the original definition.
                                           If result.IsSuccess Then
                                               sourceAzureFileDef = result.Value
                                               Dim blobExists = Await Me._blobService.ExistsAsync(New GetBlobRequest(sourceAzureFileDef), System.Threading.CancellationToken.None)
                                               If sourceAzureFileDef IsNot Nothing AndAlso blobExists Then
                                                   If Not _documentDimensionsConstraints.ValidDocumentDimensions Then
                                                       ' Rescaling works on a copy with the _alt postfix,
                                                       ' so the source blob is left unchanged. The copy
                                                       ' then replaces result.Value.
                                                       targetAzureFileDef = sourceAzureFileDef.CloneDefinitionWithPostfix("_alt")
                                                       Await Me._blobService.CopyAsync(New CopyBlobRequest(sourceAzureFileDef, targetAzureFileDef), System.Threading.CancellationToken.None)
                                                       Dim backgroundDocumentHelper = New PdfDocumentRescalingHelper(Me._blobService, _documentDimensionsConstraints.TargetDocumentDimensions.DocumentWidth, _documentDimensionsConstraints.TargetDocumentDimensions.DocumentHeight, _documentDimensionsConstraints.ResizePermitted)
                                                       Await backgroundDocumentHelper.Scale(New DownloadBlobRequest(targetAzureFileDef))
                                                   Else
                                                       targetAzureFileDef = sourceAzureFileDef
                                                   End If
                                               End If
                                               If targetAzureFileDef IsNot Nothing Then
                                                   result.Value = targetAzureFileDef
                                               End If
                                           End If
                                       End Function)
                End If

            Catch ex As Exception
                Dim targetRecipients = Recipients.OfType(Of DccLetterRecipients)().Where(Function(b) b.BatchId = batchId)
                Dim message = $"Exception occurred scaling DCC documents in Batch ID [{batchId}] caused by {ex.Message}."
                AssignErrorToEachRecipient(batchLetterResults, targetRecipients, currentFuzeProcessStatus, message)
                _logger.LogError(ex, message)
                batchDocumentsFound(batchId) = False
            End Try
        Next
        currentFuzeProcessStatus = Alvinex.Core.Models.Common.MailFuzeResult.ProcessStatus.NotificationComplete

        ' copy each document to its recipient
        For Each batchId In batches
            If Not batchDocumentsFound(batchId) Then
                Continue For
            End If

            For Each result In batchCanPerformSuccess(batchId)

                ' Reverses the _alt postfix so rescaled and original files match alike. Example:
                ' with company C1, batch 7 and document 42, "C1-7-42_alt.pdf" becomes
                ' "C1-7-42.pdf", which matches that recipient.
                Dim pdfFileNameFromScaledDocument = Path.GetFileName(result.Value.FileName).Replace("_alt.pdf", ".pdf")
                Dim recipient = Recipients.OfType(Of DccLetterRecipients)().FirstOrDefault(Function(r) pdfFileNameFromScaledDocument = $"{companyId}-{r.BatchId}-{r.DocumentId}.pdf")

                ' Recipients that already hold an error result are not overwritten. Documents
                ' whose name matches no recipient are ignored.
                If recipient IsNot Nothing AndAlso
                 batchLetterResults.ContainsKey(recipient) AndAlso
                (batchLetterResults(recipient) Is Nothing OrElse batchLetterResults(recipient).IsSuccess) Then

                    Try
                        ' Example name: "<transaction>--R15--<new guid>.pdf". The fresh guid keeps
                        ' names unique even if the same recipient is written twice.
                        Dim newFileName = $"{Me._transactionId}--{recipient.RecipientID}--{Guid.NewGuid}{Path.GetExtension(result.Value.FileName)}"
                        ' Path.Combine uses the platform's directory separator, so the blob name
                        ' is the working folder plus the new file name.
                        Dim fqBlobName = Path.Combine(Me.WorkingBlobPath, newFileName)


                        Dim newAzureFileDef As New AzureFileDefinition(_targetContainer, fqBlobName)

                        Await Me._blobService.CopyAsync(New CopyBlobRequest(result.Value, newAzureFileDef), System.Threading.CancellationToken.None)
                        ' On success the result points at the recipient's own copy, not at the
                        ' shared batch document.
                        batchLetterResults(recipient) = New Alvinex.Core.Models.Common.MailFuzeResult With {.IsSuccess = True, .Status = currentFuzeProcessStatus, .Value = newAzureFileDef}

                    Catch ex As Exception
                        ' A failed copy is stored as a non-success result, so only this recipient
                        ' is marked failed.
                        batchLetterResults(recipient) = New Alvinex.Core.Models.Common.MailFuzeResult With {.Status = currentFuzeProcessStatus, .Message = ex.Message}
                    End Try
                End If
            Next
        Next
        ' Recipients still unset at this point have no error and no matching document. They all
        ' receive one generic message at the NotificationComplete stage.
        Dim notCompleted = Recipients.OfType(Of DccLetterRecipients)().Where(Function(r) Not batchLetterResults.ContainsKey(r) OrElse batchLetterResults(r) Is Nothing)
        If notCompleted.Any() Then

            AssignErrorToEachRecipient(batchLetterResults, notCompleted, currentFuzeProcessStatus, $"Unable to process DCC document to letter.")

        End If


        Return batchLetterResults
    End Function
    Private Async Function SetPageCountAndMergeDownloadedFiles(ByVal runLetterTemplatesResult As SortedDictionary(Of TLetterRecipient, Alvinex.Core.Models.Common.MailFuzeResult)) _
                             As Task(Of Alvinex.Core.Models.Common.CorePFResult(Of SortedDictionary(Of TLetterRecipient, Alvinex.Core.Models.Common.MailFuzeResult)))

        ' repetitive blob pdf downloads within service for merge?
        Dim pdfMergeHelper = New AzurePdfMergeHelper(Of TLetterRecipient)(Me._blobService, Me._targetContainer)
        Dim mergeDownloadedLetterTemplatesResult As Alvinex.Core.Models.Common.CorePFResult(Of SortedDictionary(Of TLetterRecipient, Alvinex.Core.Models.Common.MailFuzeResult)) = Nothing
        ' The transaction id string is passed to the merge helper along with the results. The
        ' helper's result is returned as it is, and Run interprets it.
        mergeDownloadedLetterTemplatesResult = Await pdfMergeHelper.MergePdfFilesAndSetPageCount(runLetterTemplatesResult, _transactionId.ToString)

        Return mergeDownloadedLetterTemplatesResult
    End Function


    Private Async Function SetPageCount(ByVal runLetterTemplatesResult As SortedDictionary(Of TLetterRecipient, Alvinex.Core.Models.Common.MailFuzeResult)) _
                             As Task(Of Alvinex.Core.Models.Common.CorePFResult(Of SortedDictionary(Of TLetterRecipient, Alvinex.Core.Models.Common.MailFuzeResult)))

        ' repetitive blob pdf downloads within service for merge?
        Dim pdfMergeHelper = New AzurePdfMergeHelper(Of TLetterRecipient)(Me._blobService, Me._targetContainer)

        ' Unlike the merge path, only page counts are set here, and no merge is done.
        Return Await pdfMergeHelper.SetPageCount(runLetterTemplatesResult)
    End Function

End Class
