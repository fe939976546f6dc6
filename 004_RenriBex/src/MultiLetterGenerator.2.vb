' Builds one combined PDF per recipient from an ordered list of letter parts held in blob storage.
' Run first has a generator for each part type (letter, statement, fixed or merge file, address
' wizard) produce that part for the recipients. The output goes into the "working" container, in a
' folder named by the transaction ID, and each part's results are stored under a fresh key. Run
' then walks the recipients, collects each recipient's result from every part and merges them into
' one PDF, which it may move into a dated folder of the target container. Last, it either merges
' all recipients' files into one transaction PDF or only sets page counts, and then deletes the
' working folder.
Imports System.IO
Imports Alvinex.Core.Models.MailFuze
Imports Microsoft.Extensions.Logging
Imports Microsoft.Extensions.Logging.Abstractions

''' <summary>
''' Each instance carries the settings for one transaction ID, which names the working folder, the
''' folder deleted at the end of Run and the combined output blob.
''' </summary>
Public Class MultiLetterGenerator

#Region "Fields"

    ''' <summary>
    ''' This URL and the token below are passed unchanged to every Letters template-type lookup and
    ''' to the letter and statement generators.
    ''' </summary>
    Dim _rentManagerRestURL As String

    Dim _apiToken As String

    ''' <summary>
    ''' Parts in output order; a part's position in this sequence decides which generated key in Run
    ''' its results are stored under.
    ''' </summary>
    Dim _letterParts As IEnumerable(Of LetterPart) = Nothing

    ''' <summary>
    ''' Passed through to every part generator; Run does not use it directly.
    ''' </summary>
    Private ReadOnly _documentDimensionsConstraints As Alvinex.Core.Models.Utilities.PdfUtilities.DocumentDimensionsConstraints

    ''' <summary>
    ''' The local working blob service
    ''' </summary>
    Private ReadOnly _blobService As Alvinex.Core.BlobStorage.IBlobService

    ''' <summary>
    ''' Supplies the year/month/day folder for the moved per-recipient files; it is not read from
    ''' the clock.
    ''' </summary>
    Private ReadOnly _createdOn As DateTime

    ''' <summary>
    ''' Batch size and parallelism are forwarded only to the letter and statement generators, not to
    ''' the fixed-file or address wizard ones.
    ''' </summary>
    Private ReadOnly _batchSize As Integer
    Private ReadOnly _maxDegreeOfParallelism As Integer

    Private ReadOnly _documentNeedsTweaks As Boolean


    ''' <summary>
    ''' The name of the target Azure Blob container
    ''' </summary>
    Private ReadOnly _targetContainer As String

#End Region

    ''' <summary>
    ''' Names the working folder, the final merged blob and the folder deleted when Run finishes;
    ''' every part generator also receives it.
    ''' </summary>
    Private _transactionID As Guid

    ''' <summary>
    ''' Gets or sets the logger.
    ''' </summary>
    Private _logger As ILogger

#Region "Lifetime"

    ''' <summary>
    ''' Delegates to the full constructor with a batch size of 25 and a maximum degree of
    ''' parallelism of 5.
    ''' </summary>
    Sub New(blobService As Alvinex.Core.BlobStorage.IBlobService,
            rentManagerRestURL As String,
            apiToken As String,
            transactionID As Guid,
            letterParts As IEnumerable(Of LetterPart),
            documentDimensionsConstraints As Alvinex.Core.Models.Utilities.PdfUtilities.DocumentDimensionsConstraints,
            targetContainer As String,
            createdOn As Date,
            Recipients As IEnumerable(Of LetterRecipients),
            Optional logger As ILogger = Nothing)

        Me.New(blobService,
               rentManagerRestURL,
               apiToken,
               transactionID,
               letterParts,
               documentDimensionsConstraints,
               targetContainer,
               createdOn,
               Recipients,
               25,
               5,
               logger)


    End Sub

    ''' <summary>
    ''' Stores its arguments as given without checking them; a missing logger is replaced by
    ''' NullLogger so later logging calls need no null check.
    ''' </summary>
    Sub New(blobService As Alvinex.Core.BlobStorage.IBlobService,
            rentManagerRestURL As String,
            apiToken As String,
            transactionID As Guid,
            letterParts As IEnumerable(Of LetterPart),
            documentDimensionsConstraints As Alvinex.Core.Models.Utilities.PdfUtilities.DocumentDimensionsConstraints,
            targetContainer As String,
            createdOn As Date,
            Recipients As IEnumerable(Of LetterRecipients),
            batchSize As Integer,
            maxDegreeOfParallelism As Integer,
            Optional logger As ILogger = Nothing)
        _blobService = blobService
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
        _logger = If(logger, NullLogger.Instance)
    End Sub

#End Region

#Region "Properties"
    ''' <summary>
    ''' All recipients; current-stage letter parts only use those that have a current-stage template
    ''' ID.
    ''' </summary>
    Private Property Recipients As IEnumerable(Of LetterRecipients)

    ''' <summary>
    ''' Set from the transaction ID at the start of Run; used as the folder for every part and for
    ''' each per-recipient merged file in the "working" container.
    ''' </summary>
    Private Property WorkingBlobPath As String

#End Region


    ''' <summary>
    ''' Uses the transaction ID's string form as the working folder and reports success.
    ''' </summary>
    Private Function SetWorkingBlobPath() _
        As PFResult

        WorkingBlobPath = _transactionID.ToString


        Return New PFResult With {.IsSuccess = True}
    End Function

    ''' <summary>
    ''' Returns one entry per recipient: a success holds the merged file definition with its total
    ''' page count, a failure holds the message of the first problem found. mergeLetters chooses
    ''' between producing one combined transaction PDF and only counting pages.
    ''' </summary>
    Public Async Function Run(mergeLetters As Boolean) As Task(Of SortedDictionary(Of LetterRecipients, RentManagerResult))
        Dim letterTemplateParts As New SortedList(Of LetterRecipients, SortedDictionary(Of LetterRecipients, RentManagerResult))()
        Dim finalResult = New SortedDictionary(Of LetterRecipients, RentManagerResult)()

        Dim setWorkingBlobPathResult = SetWorkingBlobPath()

        If Not setWorkingBlobPathResult.IsSuccess Then
            _logger.LogError(setWorkingBlobPathResult.Message)
            Throw New Exception(setWorkingBlobPathResult.Message)
        End If

        ' Makes one key per part: fresh Guids sorted ascending, so the i-th key goes to the i-th
        ' part. Wrapping them in LetterRecipients lets them key the same dictionary types as real
        ' recipients; three parts give three distinct keys, none tied to a real recipient.
        Dim indexes = Enumerable.Range(0, _letterParts.Count()).
            Select(Function(x) Guid.NewGuid()).
            OrderBy(Function(x) x).
            Select(Function(x) New LetterRecipients() With {.RecipientID = x}).
            ToArray()


        Dim nonCurrentStageLetterParts = _letterParts.Where(Function(p) p.IsCurrentStageLetter = False).ToList()
        Dim currentStageLetterParts = _letterParts.Where(Function(p) p.IsCurrentStageLetter = True).ToList()

        ' Groups recipients by current-stage template ID, leaving out those with no RecipientInfo
        ' or no such ID. A current-stage part then produces nothing for those recipients, and they
        ' later fail with the missing-part message. Recipients with IDs 7, 7 and 9 give two
        ' groups.
        Dim currentStageLetterPartsRecipients As Dictionary(Of Integer, List(Of LetterRecipients)) =
            Recipients.
            Where(Function(r) r.RecipientInfo?.CurrentStageTemplateID IsNot Nothing).
            GroupBy(Function(r) r.RecipientInfo.CurrentStageTemplateID.Value).
            ToDictionary(Function(g) g.Key, Function(g) g.ToList())

        ' Fetches each distinct template's type once up front, so every current-stage part reuses
        ' the value instead of calling the service again.
        Dim currentStageTypesByTemplate As New Dictionary(Of Integer, String)
        For Each templateId In currentStageLetterPartsRecipients.Keys
            Dim templateType As String = Letters.GetLetterTemplateType(_rentManagerRestURL, _apiToken, templateId)
            currentStageTypesByTemplate.Add(templateId, templateType)
        Next

        ' Position in _letterParts, used to store each part under its matching key in indexes.
        Dim index As Integer = 0
        For Each letterPart In _letterParts
            Dim currentStatementPartsDownloadAndPageCountResults As SortedDictionary(Of LetterRecipients, RentManagerResult) = Nothing

            ' Each branch runs a generator over the recipients and keeps its per-recipient result
            ' dictionary. An unknown type logs and throws, which ends Run before any merge or
            ' cleanup.
            Select Case letterPart.Type
                Case LetterPartType.Letter
                    If letterPart.IsCurrentStageLetter Then
                        ' Runs the generator once per current-stage template, each time over only
                        ' that template's recipients, and combines the results into one dictionary
                        ' so the part looks like any other. If no recipient has such a template,
                        ' the dictionary stays Nothing and every recipient then fails with the
                        ' missing-results message.
                        For Each currentTemplateId In currentStageLetterPartsRecipients.Keys
                            Dim templateRecipients As List(Of LetterRecipients) = currentStageLetterPartsRecipients(currentTemplateId)
                            ' Falls back to an empty type if the lookup table has no entry for
                            ' this template.
                            Dim currentTemplateType As String = If(currentStageTypesByTemplate.ContainsKey(currentTemplateId), currentStageTypesByTemplate(currentTemplateId), String.Empty)

                            Dim templateResults As SortedDictionary(Of LetterRecipients, RentManagerResult) =
                                Await (New RentManagerLetterGenerator(_blobService,
                                                                      _rentManagerRestURL,
                                                                      _apiToken,
                                                                      _transactionID,
                                                                      currentTemplateId,
                                                                      _documentDimensionsConstraints,
                                                                      New Alvinex.Core.BlobStorage.AzureFileDefinition("working", WorkingBlobPath, Nothing, Nothing),
                                                                      "working",
                                                                      _targetContainer,
                                                                      templateRecipients,
                                                                      _batchSize,
                                                                      _maxDegreeOfParallelism,
                                                                      _logger,
                                                                      currentTemplateType).Run(False))

                            If currentStatementPartsDownloadAndPageCountResults Is Nothing Then
                                currentStatementPartsDownloadAndPageCountResults = New SortedDictionary(Of LetterRecipients, RentManagerResult)()
                            End If

                            ' SortedDictionary.Add throws if two template runs return the same
                            ' recipient key.
                            For Each templateResult In templateResults
                                currentStatementPartsDownloadAndPageCountResults.Add(templateResult.Key, templateResult.Value)
                            Next
                        Next
                    Else
                        ' Looked up again for each such part rather than cached like the
                        ' current-stage types.
                        Dim letterTemplateType As String = Letters.GetLetterTemplateType(_rentManagerRestURL, _apiToken, letterPart.LetterTemplate)

                        Dim letterPartsDownloaded As SortedDictionary(Of LetterRecipients, RentManagerResult) =
                            Await (New RentManagerLetterGenerator(_blobService,
                                                                  _rentManagerRestURL,
                                                                  _apiToken,
                                                                  _transactionID,
                                                                  letterPart.LetterTemplate,
                                                                  _documentDimensionsConstraints,
                                                                  New Alvinex.Core.BlobStorage.AzureFileDefinition("working", WorkingBlobPath, Nothing, Nothing),
                                                                  "working",
                                                                  _targetContainer,
                                                                  Recipients,
                                                                  _batchSize,
                                                                  _maxDegreeOfParallelism,
                                                                  _logger,
                                                                  letterTemplateType).Run(False))

                        currentStatementPartsDownloadAndPageCountResults = letterPartsDownloaded
                    End If

                Case LetterPartType.Statement
                    ' The part's date range, comment and display flags go straight to the
                    ' statement generator, which runs over all recipients.
                    Dim currentStageStatementPartsDownloaded = Await (New RentManagerStatementGenerator(_blobService,
                                                                                                        _rentManagerRestURL,
                                                                                                        _apiToken,
                                                                                                        _transactionID,
                                                                                                        letterPart.LetterTemplate,
                                                                                                        letterPart.StartDate,
                                                                                                        letterPart.EndDate,
                                                                                                        letterPart.Comment,
                                                                                                        letterPart.ShowUnpostedPerDayLateFeesToDay,
                                                                                                        letterPart.ShowDailyInterestLoans,
                                                                                                        letterPart.ShowMeterReadingsAndUsage,
                                                                                                        letterPart.ShowCalculationDetailsMUPlus,
                                                                                                        _documentDimensionsConstraints,
                                                                                                        New Alvinex.Core.BlobStorage.AzureFileDefinition("working", WorkingBlobPath, Nothing, Nothing),
                                                                                                        "working",
                                                                                                        _targetContainer,
                                                                                                        Recipients,
                                                                                                        _batchSize,
                                                                                                        _maxDegreeOfParallelism,
                                                                                                        _logger).Run(False))

                    currentStatementPartsDownloadAndPageCountResults = currentStageStatementPartsDownloaded

                ' Fixed and merge files share one generator, and IsMergeFile tells it which kind
                ' of file it is handling.
                Case LetterPartType.FixedFile, LetterPartType.MergeFile
                    Dim currentStageStatementPartsDownloaded As SortedDictionary(Of LetterRecipients, RentManagerResult) =
                                    Await (New FixedLetterGenerator(_blobService,
                                                                    _transactionID,
                                                                    letterPart.FixedFileId,
                                                                    letterPart.IsMergeFile,
                                                                    _documentDimensionsConstraints,
                                                                    "working",
                                                                    Recipients,
                                                                    _logger).Run(False))

                    currentStatementPartsDownloadAndPageCountResults = currentStageStatementPartsDownloaded


                ' Address wizard parts reuse FixedFileId together with the part's page option.
                Case LetterPartType.AddressWizard
                    Dim currentStageStatementPartsDownloaded As SortedDictionary(Of LetterRecipients, RentManagerResult) =
                                    Await (New AddressWizardLetterGenerator(_blobService,
                                                                            _transactionID,
                                                                            letterPart.FixedFileId,
                                                                            letterPart.AddressWizardPageOption,
                                                                            _documentDimensionsConstraints,
                                                                            "working",
                                                                            Recipients,
                                                                            _logger).Run(False))

                    currentStatementPartsDownloadAndPageCountResults = currentStageStatementPartsDownloaded

                Case Else
                    Dim msg = $"Unsupported Mailing Part Type [{letterPart.Type}] in MultiLetterGenerator."
                    _logger.LogError(msg)
                    Throw New Exception(msg)
            End Select

            ' SortedList.Add throws on a duplicate key; the keys in indexes are distinct Guids, so
            ' each part gets its own entry.
            letterTemplateParts.Add(indexes(index), currentStatementPartsDownloadAndPageCountResults)
            index += 1
        Next

        ' Per-recipient merges read their parts from and write their output to the "working"
        ' container.
        Dim mergeHelper As New AzurePdfMergeHelper(_blobService, "working")

        ' Preview output stays in the working container; any other target has the file moved into
        ' a dated folder.
        Dim createDirectoryPart As Boolean = True
        If _targetContainer = "preview" Then createDirectoryPart = False

        For Each rec In Recipients
            Dim runMultiLetterTemplatesResult As New SortedDictionary(Of LetterRecipients, RentManagerResult)

            ' Starts as a success with CollateFile status; the checks below turn it into a failure
            ' carrying the first problem found.
            Dim recipientResult As New RentManagerResult With {.IsSuccess = True, .Status = RentManagerResult.RentManagerStatus.CollateFile}

            ' Empty only when there are no letter parts at all.
            If Not letterTemplateParts.Any() Then
                recipientResult.Message = $"No letter parts for [{rec.FullNameWithComma}]"
                recipientResult.IsSuccess = False
            Else
                ' Walks the part keys in their sorted order; the first missing or failed part
                ' stops the walk, and the recipient then gets no merged file.
                For Each partIndex In indexes
                    Dim letterPartResults As SortedDictionary(Of LetterRecipients, RentManagerResult) = Nothing
                    Dim recipientPartResult As RentManagerResult = Nothing

                    ' A part whose generator left no dictionary fails here, for example a
                    ' current-stage part with no matching recipients.
                    If letterTemplateParts Is Nothing OrElse Not letterTemplateParts.TryGetValue(partIndex, letterPartResults) OrElse letterPartResults Is Nothing Then
                        recipientResult.Message = $"A letter part is missing results for [{rec.FullNameWithComma}]"
                        recipientResult.IsSuccess = False
                        Exit For
                    End If

                    ' The recipient is absent from this part's results, for example because it was
                    ' left out of every current-stage group.
                    If letterPartResults Is Nothing OrElse Not letterPartResults.TryGetValue(rec, recipientPartResult) OrElse recipientPartResult Is Nothing Then
                        recipientResult.Message = $"A letter part was missing for [{rec.FullNameWithComma}]"
                        recipientResult.IsSuccess = False
                        Exit For
                    End If

                    ' The failed part's message and status are copied so the caller sees why that
                    ' part failed.
                    If Not recipientPartResult.IsSuccess Then
                        recipientResult.Message = recipientPartResult.Message
                        recipientResult.Status = recipientPartResult.Status
                        recipientResult.IsSuccess = False
                        Exit For
                    End If

                    ' Keyed by part key rather than by recipient, so each of this recipient's
                    ' parts is a separate entry for the merge helper.
                    runMultiLetterTemplatesResult.Add(partIndex, recipientPartResult)
                Next
            End If

            If recipientResult.IsSuccess = True Then

                ' Named by recipient ID and written under the working folder, giving a path of the
                ' form transaction folder, then recipient ID with ".pdf".
                Dim fileName As String = rec.RecipientID.ToString() & ".pdf"
                Dim localPath As String = Path.Combine(WorkingBlobPath, fileName)
                Dim mergeResults As PFResult(Of SortedDictionary(Of LetterRecipients, RentManagerResult)) = Await mergeHelper.MergePdfFilesAndSetPageCount(Of RentManagerResult)(runMultiLetterTemplatesResult, localPath)

                If mergeResults.IsSuccess = True Then

                    Dim azureFileDef As New Alvinex.Core.BlobStorage.AzureFileDefinition("working", localPath, Nothing, Nothing) With {.FileName = fileName, .ContentType = "application/pdf"}

                    If createDirectoryPart = True Then
                        ' Builds year, month and day segments with the month and day padded to two
                        ' digits, so month 3 becomes "03"; Path.Combine joins them with the
                        ' platform's directory separator.
                        Dim remoteBlobPath As String = Path.Combine(CStr(_createdOn.Year), _createdOn.Month.ToString("00"), _createdOn.Day.ToString("00"), fileName)

                        Dim movedFileDef As New Alvinex.Core.BlobStorage.AzureFileDefinition(_targetContainer, remoteBlobPath, Nothing, Nothing) With {.FileName = fileName, .ContentType = azureFileDef.ContentType}

                        Await _blobService.MoveAsync(New Alvinex.Core.BlobStorage.MoveBlobRequest(azureFileDef, movedFileDef),
                                                     Threading.CancellationToken.None)

                        ' After the move, the definition is replaced so the result points at the
                        ' blob's new location.
                        azureFileDef = movedFileDef

                    End If

                    recipientResult.Value = azureFileDef
                    ' Total pages is the sum over the recipient's parts, so a 2-page letter plus a
                    ' 1-page statement gives 3; the count comes from the parts, not from the
                    ' merged file.
                    recipientResult.Value.PageCount = runMultiLetterTemplatesResult.Sum(Function(part) part.Value.Value.PageCount)

                    finalResult.Add(rec, recipientResult)

                Else
                    ' Merge failures are recorded for the recipient rather than thrown, so the
                    ' remaining recipients are still processed.
                    recipientResult.IsSuccess = False
                    recipientResult.Message = $"Could not merge letter parts or get page count caused by {mergeResults.Message}"

                    finalResult.Add(rec, recipientResult)
                End If
            Else
                ' Failed recipients still get an entry, so the caller sees each recipient that
                ' reached this point.
                finalResult.Add(rec, recipientResult)
            End If


        Next




        Dim mergeDocs As PFResult(Of SortedDictionary(Of LetterRecipients, RentManagerResult))

        ' Either merges all recipients' files into one transaction PDF in the target container or
        ' only sets page counts.
        If mergeLetters Then
            mergeDocs = Await SetPageCountAndMergeDownloadedFiles(finalResult)

        Else
            mergeDocs = Await SetPageCount(finalResult)

        End If

        ' The helper's entries are folded back only on success; on failure, finalResult is
        ' returned as built.
        If mergeDocs.IsSuccess = True Then
            finalResult.MergeWith(mergeDocs.Value, False)
        End If


        ' Removes every blob under the transaction's working folder once the merges are done; an
        ' exception earlier in Run skips this step.
        Await _blobService.DeleteAsync(New Alvinex.Core.BlobStorage.DeleteAllBlobsInPathRequest("working", _transactionID.ToString),
                                                  Threading.CancellationToken.None)

        Return finalResult
    End Function

    ''' <summary>
    ''' Writes the combined file as the transaction ID followed by ".pdf" in the target container.
    ''' </summary>
    Private Async Function SetPageCountAndMergeDownloadedFiles(ByVal runLetterTemplatesResult As SortedDictionary(Of LetterRecipients, RentManagerResult)) As Task(Of PFResult(Of SortedDictionary(Of LetterRecipients, RentManagerResult)))
        Dim newAzurePdfMergeHelper As New AzurePdfMergeHelper(_blobService, _targetContainer)

        Return Await newAzurePdfMergeHelper.MergePdfFilesAndSetPageCount(Of RentManagerResult)(runLetterTemplatesResult, $"{_transactionID}.pdf")
    End Function

    ''' <summary>
    ''' Has the helper set page counts for the given results against the target container, without
    ''' merging them.
    ''' </summary>
    Private Async Function SetPageCount(ByVal runLetterTemplatesResult As SortedDictionary(Of LetterRecipients, RentManagerResult)) As Task(Of PFResult(Of SortedDictionary(Of LetterRecipients, RentManagerResult)))
        Dim newAzurePdfMergeHelper As New AzurePdfMergeHelper(_blobService, _targetContainer)

        Return Await newAzurePdfMergeHelper.SetPageCount(Of RentManagerResult)(runLetterTemplatesResult)
    End Function

End Class
