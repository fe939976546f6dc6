' Asks Rent Manager to generate a letter for each recipient, copies each generated file into blob
' storage, and then counts the pages of the copies, merging them if asked. Run drives the process:
' RunLetterTemplates gets the raw API responses from the subclass's RunTemplate and ties each one
' to a recipient, DownloadRunLetterTemplatesFiles copies the linked files into blobs, and the rest
' rescales, counts and merges. Every stage keys its results by recipient in a SortedDictionary, so
' T must be comparable by the default comparer. The constructor fills the fields and Recipients
' that all stages read.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Runtime.CompilerServices
Imports Alvinex.Core.BlobStorage
Imports Alvinex.Core.Models.Common
Imports Alvinex.Core.Models.MailFuze
Imports Alvinex.Core.Models.Utilities.PdfUtilities
Imports Alvinex.Core.Utilities
Imports Microsoft.Extensions.Logging
Imports System.Linq

Public MustInherit Class RentManagerTemplateGenerator(Of T As LetterRecipientBase)

    Protected ReadOnly _blobService As IBlobService
    Protected ReadOnly _rentManagerRestURL As String
    Protected ReadOnly _apiToken As String
    ''' <summary>
    ''' Decides in Run whether every successful letter is rescaled to TargetDocumentDimensions
    ''' before counting and merging.
    ''' </summary>
    Protected ReadOnly _documentDimensionsConstraints As DocumentDimensionsConstraints
    ''' <summary>
    ''' Container and blob prefix where each downloaded letter is written, one blob per recipient.
    ''' </summary>
    Protected ReadOnly _azureTargetPath As AzureFileDefinition
    Protected ReadOnly _sourceContainer As String
    Protected ReadOnly _targetContainer As String
    Protected ReadOnly _batchSize As Integer
    Protected ReadOnly _maxDegreeOfParallelism As Integer
    ''' <summary>
    ''' Passed as a string to the merge helper when letters are merged.
    ''' </summary>
    Protected ReadOnly _transactionID As Guid
    ''' <summary>
    ''' Optional; every use goes through ?. so Nothing only turns logging off.
    ''' </summary>
    Protected ReadOnly _logger As ILogger

    ''' <summary>
    ''' Parsed as a RentManagerLetterPartType name to choose which recipient ID the API's
    ''' EntityKeyID is matched against; Nothing or an unknown name falls back to LetterRecipientID.
    ''' </summary>
    Protected ReadOnly _letterTemplateType As String

    ''' <summary>
    ''' Only stores its arguments. Recipients is enumerated several times later, so a lazy sequence
    ''' is re-evaluated on each pass.
    ''' </summary>
    Public Sub New(blobService As IBlobService,
                   rentManagerRestURL As String,
                   apiToken As String,
                   transactionID As Guid,
                   documentDimensionsConstraints As DocumentDimensionsConstraints,
                   azureTargetPath As AzureFileDefinition,
                   sourceContainer As String,
                   targetContainer As String,
                   recipients As IEnumerable(Of T),
                   batchSize As Integer,
                   maxDegreeOfParallelism As Integer,
                   Optional logger As ILogger = Nothing,
                   Optional letterTemplateType As String = Nothing)
        _blobService = blobService
        _rentManagerRestURL = rentManagerRestURL
        _apiToken = apiToken
        _transactionID = transactionID
        _documentDimensionsConstraints = documentDimensionsConstraints
        _azureTargetPath = azureTargetPath
        _sourceContainer = sourceContainer
        _targetContainer = targetContainer
        Me.Recipients = recipients
        _batchSize = batchSize
        _maxDegreeOfParallelism = maxDegreeOfParallelism
        _logger = logger
        _letterTemplateType = letterTemplateType
    End Sub

    ''' <summary>
    ''' Both letter templates are the same except ApplicantInfo
    ''' The intended recipient is either ApplicantInfo or ApplicationInfo by the letter part
    ''' </summary>
    Public Function RunLetterTemplates() As IDictionary(Of T, CorePFResult(Of RunLetterUniversalResponse))
        ' Only the first failing response is kept as letterTemplateError. gotError makes later
        ' failures leave it unchanged.
        Dim gotError As Boolean = False
        Dim letterTemplateError As CorePFResult(Of RunLetterUniversalResponse) = Nothing
        Dim templatesToGenerate As New Letters()
        Dim letterTemplateResponse As IList(Of PFDataResponse(Of RunLetterUniversalResponse)) = RunTemplate()

        ' Seeds a result slot for every recipient, set to Nothing, so recipients the API never
        ' mentions still appear as keys. ToDictionary throws if two recipients are equal.
        Dim runLetterTemplateResults As SortedDictionary(Of T, CorePFResult(Of RunLetterUniversalResponse)) = New SortedDictionary(Of T, CorePFResult(Of RunLetterUniversalResponse))(Recipients.ToDictionary(Function(x) x, Function(y) CType(Nothing, CorePFResult(Of RunLetterUniversalResponse))))

        For Each responseRecord As PFDataResponse(Of RunLetterUniversalResponse) In letterTemplateResponse
            ' A ReturnCode of -4 is handled like 0: its ValueList is still read. Any other code is
            ' recorded as an error.
            If responseRecord.ReturnCode = 0 OrElse responseRecord.ReturnCode = -4 Then

                For Each data As RunLetterUniversalResponse In responseRecord.ValueList
                    Dim recipientEntityId As Integer = data.EntityKeyID
                    Dim url As String = data.URL
                    ' An EntityKeyID of 0 or below aborts the whole run with an exception instead
                    ' of marking one recipient as failed.
                    If recipientEntityId < 1 Then
                        Throw New KeyNotFoundException($"Rent Manager returned a RunLetterTemplate result with an unknown Entity ID '{recipientEntityId}'.")
                    End If

                    Dim matchedRecipients As IList(Of T) = Nothing

                    Dim letterTemplateType As RentManagerLetterPartType
                    ' For GeneralStepOne_App the ID refers to RecipientInfo.AlternateEntityID, and
                    ' only recipients that are RentManagerExtendedLetterRecipients can match.
                    ' Recipients of other types are skipped for that part.
                    If [Enum].TryParse(Me._letterTemplateType, letterTemplateType) AndAlso letterTemplateType = RentManagerLetterPartType.GeneralStepOne_App Then
                        Dim extendedRecipients As IEnumerable(Of RentManagerExtendedLetterRecipients) = Recipients.OfType(Of RentManagerExtendedLetterRecipients)()
                        matchedRecipients = extendedRecipients.Where(Function(x) x.RecipientInfo.AlternateEntityID = recipientEntityId).Cast(Of T).ToList()
                    Else
                        matchedRecipients = Recipients.Where(Function(x) x.LetterRecipientID = recipientEntityId).ToList()
                    End If

                    ' An ID that matches no recipient throws, and no partial results are returned.
                    ' An ID that matches several recipients gives each of them its own result.
                    If matchedRecipients Is Nothing OrElse matchedRecipients.Count = 0 Then
                        Throw New KeyNotFoundException($"Rent Manager returned a RunLetterTemplate result for Entity ID '{recipientEntityId}'. That id was not in the given recipient list.")
                    End If

                    Dim error_reason As String = Nothing
                    ' The checks run in order (missing, empty, not an absolute URI), so the first
                    ' reason that applies wins. For example, "docs/a.pdf" passes the first two
                    ' checks and fails the third.
                    If url Is Nothing Then
                        error_reason = "No file link returned in RunLetterTemplate result."
                    ElseIf String.IsNullOrEmpty(data.URL) Then
                        error_reason = "File link returned an empty URL in RunLetterTemplate result."
                    ElseIf Not Uri.IsWellFormedUriString(data.URL, UriKind.Absolute) Then
                        error_reason = "File link returned an invalid URL in RunLetterTemplate result."
                    End If

                    For Each recipient As T In matchedRecipients
                        If Not String.IsNullOrEmpty(error_reason) Then
                            runLetterTemplateResults(recipient) = New CorePFResult(Of RunLetterUniversalResponse) With {
                                .Message = error_reason
                            }
                        Else
                            runLetterTemplateResults(recipient) = New CorePFResult(Of RunLetterUniversalResponse) With {
                                .IsSuccess = True,
                                .Value = New RunLetterUniversalResponse With {
                                    .FileName = $"{System.Guid.NewGuid().ToString()}{Path.GetExtension(data.FileName)}",
                                    .URL = url
                                }
                            }
                        End If
                    Next
                Next
            Else
                If Not gotError Then
                    letterTemplateError = New CorePFResult(Of RunLetterUniversalResponse) With {.Message = responseRecord.ErrorMessage}

                    gotError = True
                End If
            End If
        Next

        ' Set error info for set of rows that are corresponding to Api request
        If gotError Then
            ' Once any response failed, every recipient, including those matched successfully
            ' above, is given the same shared error object.
            Dim keys As SortedDictionary(Of T, CorePFResult(Of RunLetterUniversalResponse)).KeyCollection = runLetterTemplateResults.Keys

            If keys.Count > 0 Then
                Dim endIndex As Integer = keys.Count - 1

                For j As Integer = 0 To endIndex
                    ' keys(j) goes through LINQ element access on the key collection. Only values
                    ' of existing keys are replaced, never keys added.
                    If runLetterTemplateResults.ContainsKey(keys(j)) Then
                        runLetterTemplateResults(keys(j)) = letterTemplateError
                    End If
                Next
            End If
        End If

        Return runLetterTemplateResults
    End Function

    'NOTE: This function runs the appropriate API for the client on the Recipients. These records should be Extended Tenant Info or Extended Letter Recipients.
    Protected MustOverride Function RunTemplate() As IList(Of PFDataResponse(Of RunLetterUniversalResponse))

    ''' <summary>
    ''' Set once by the constructor. RunLetterTemplates reads it to match API results to recipients.
    ''' </summary>
    Protected Property Recipients As IEnumerable(Of T)

    Public Async Function Run(mergeLetters As Boolean) As Task(Of SortedDictionary(Of T, MailFuzeResult))

        ' The casts hold because RunLetterTemplates and DownloadRunLetterTemplatesFiles both build
        ' and return SortedDictionary instances.
        Dim runLetterTemplateResults As SortedDictionary(Of T, CorePFResult(Of RunLetterUniversalResponse)) = CType(RunLetterTemplates(), SortedDictionary(Of T, CorePFResult(Of RunLetterUniversalResponse)))
        Dim rawLetters As SortedDictionary(Of T, MailFuzeResult)
        rawLetters = CType(Await DownloadRunLetterTemplatesFiles(runLetterTemplateResults), SortedDictionary(Of T, MailFuzeResult))


        ' Rescale entire documents before attempting to merge documents
        If (Not _documentDimensionsConstraints.ValidDocumentDimensions) Then
            ' Rescale documents that were generated successfully
            Await rawLetters.ForEachAsyncForVbNet(5, Async Function(letterTemplateResult)
                                                          ' Failed letters are left as they are. Only a letter
                                                          ' that downloaded successfully has a blob to
                                                          ' rescale.
                                                          If letterTemplateResult.Value.IsSuccess Then
                                                              Dim definition As AzureFileDefinition = letterTemplateResult.Value.Value

                                                              ' The rescale works on an "_alt" copy, so the
                                                              ' downloaded blob itself stays unchanged. The copy
                                                              ' must finish before Scale reads it.
                                                              Dim resizedDefinition As AzureFileDefinition = definition.CloneDefinitionWithPostfix("_alt")

                                                              Await _blobService.CopyAsync(New CopyBlobRequest(definition, resizedDefinition), Threading.CancellationToken.None)

                                                              Dim rescaler As PdfDocumentRescalingHelper = New PdfDocumentRescalingHelper(_blobService, _documentDimensionsConstraints.TargetDocumentDimensions.DocumentWidth, _documentDimensionsConstraints.TargetDocumentDimensions.DocumentHeight, _documentDimensionsConstraints.ResizePermitted)
                                                              Await rescaler.Scale(New DownloadBlobRequest(resizedDefinition), Nothing)

                                                              ' Points the recipient's result at the rescaled
                                                              ' copy, so counting and merging later use the
                                                              ' resized file. The dictionary entry is not
                                                              ' replaced, only its Value property.
                                                              rawLetters(letterTemplateResult.Key).Value = resizedDefinition
                                                          End If
                                                      End Function)

        End If

        ' Merge the downloaded template files together if required.
        Dim mergeResult As CorePFResult(Of SortedDictionary(Of T, MailFuzeResult))
        ' Both branches set page counts. Only the first also merges the files, using the
        ' transaction ID.
        If mergeLetters Then
            mergeResult = Await SetPageCountAndMergeDownloadedFiles(rawLetters)
        Else
            mergeResult = Await SetPageCount(rawLetters)
        End If

        ' A failed merge or count leaves rawLetters as the download and rescale stages left it, so
        ' the zero-page check below still runs on it.
        If mergeResult.IsSuccess Then
            rawLetters.MergeWith(mergeResult.Value, False)
        End If

        'Overwrite any runs that may have returned no page count but no error message.
        For Each item As KeyValuePair(Of T, MailFuzeResult) In rawLetters
            ' A letter that succeeded but reports PageCount 0 is turned into an error. This also
            ' catches entries whose count was never set because the merge or count failed.
            If item.Value.IsSuccess AndAlso item.Value.Value.PageCount = 0 Then
                item.Value.IsSuccess = False
                item.Value.Message = "Rent Manager Returned a Zero Page PDF. Check for missing owner information or incomplete address information."
                item.Value.Status = MailFuzeResult.ProcessStatus.Error
            End If
        Next

        Return rawLetters

    End Function

    ''' <summary>
    ''' Copies each successful generated file from its Rent Manager URL into blob storage and
    ''' returns one MailFuzeResult per recipient. Failures are recorded per recipient and never
    ''' thrown.
    ''' </summary>
    Public Async Function DownloadRunLetterTemplatesFiles(runLetterTemplatesResult As IDictionary(Of T, CorePFResult(Of RunLetterUniversalResponse))) As Task(Of IDictionary(Of T, MailFuzeResult))

        ' Use larger source/target batch size since we only have to work with the files and not push values to Azure SQL
        Dim batchSize As Integer = 250

        ' Works in fixed blocks of 250 entries. For example, 600 recipients give blocks of 250,
        ' 250 and 100.
        Dim batchedResultSet As IEnumerable(Of IEnumerable(Of KeyValuePair(Of T, CorePFResult(Of RunLetterUniversalResponse)))) = runLetterTemplatesResult.Batch(batchSize)

        Dim letterOutputs As New RentManagerAPIHelper()
        ' Starts each result with the success flag and message from the template stage and the
        ' status Processing. Entries that already failed keep their message and are never
        ' downloaded.
        Dim rt As SortedDictionary(Of T, MailFuzeResult) = New SortedDictionary(Of T, MailFuzeResult)(runLetterTemplatesResult.ToDictionary(Function(x) x.Key, Function(y) New MailFuzeResult With {.IsSuccess = y.Value.IsSuccess, .Message = y.Value.Message, .Status = MailFuzeResult.ProcessStatus.Processing}))
        ' WebClients are reused across concurrent downloads instead of creating one per file. The
        ' factory only runs when the pool has none free.
        Dim webClientPool As ObjectPool(Of WebClient) = New ObjectPool(Of WebClient)(Function() New WebClient())

        For Each td As IEnumerableExtensions.IterationElement(Of IEnumerable(Of KeyValuePair(Of T, CorePFResult(Of RunLetterUniversalResponse)))) In batchedResultSet.Detailed()

            Await td.Value.ForEachAsyncForVbNet(5, Async Function(kvp)

                                                       ' Pass ownership and access to the file as we download file from RM and upload it to Azure
                                                       If kvp.Value.IsSuccess Then

                                                           Dim url As String = kvp.Value.Value.URL
                                                           Dim sourceFileName As String = Path.GetFileName(kvp.Value.Value.FileName)

                                                           ' Status Generation marks entries whose download was
                                                           ' attempted. Entries that failed in the template
                                                           ' stage keep Processing.
                                                           rt(kvp.Key).Status = MailFuzeResult.ProcessStatus.Generation

                                                           ' The target blob joins the _azureTargetPath.Blob
                                                           ' prefix with the GUID file name from
                                                           ' RunLetterTemplates. The content type is fixed to
                                                           ' PDF whatever the file's extension.
                                                           rt(kvp.Key).Value = New AzureFileDefinition(_azureTargetPath.Container,
                                                                                                        Path.Combine(_azureTargetPath.Blob, sourceFileName),
                                                                                                        Nothing,
                                                                                                        Nothing) With {
                                                                                                        .ContentType = "application/pdf"
                                                                                                    }

                                                           ' The client is borrowed for exactly one download.
                                                           ' The catch below makes sure an exception cannot
                                                           ' skip returning it to the pool.
                                                           Dim webClient As WebClient = webClientPool.GetObject()

                                                           Dim fileBlobResponse As PFDataResponse

                                                           Try
                                                               fileBlobResponse = Await letterOutputs.CreateAzureBlobFromRentManagerUrlAsync(_blobService,
                                                                                                      url.ToString(),
                                                                                                      rt(kvp.Key).Value,
                                                                                                      _apiToken,
                                                                                                      webClient,
                                                                                                      _logger)
                                                           Catch ex As Exception
                                                               _logger?.LogError(ex, "Failed to download file from RM to Azure in CreateAzureBlobFromRentManagerUrlAsync")
                                                               ' Any exception becomes a response with ReturnCode
                                                               ' -2, so it fails only this recipient and the rest
                                                               ' of the block goes on.
                                                               fileBlobResponse = New PFDataResponse With {
                                                               .ErrorMessage = ex.Message,
                                                               .ReturnCode = -2
                                                           }
                                                           End Try

                                                           webClientPool.PutObject(webClient)

                                                           ' Any non-zero code marks the recipient as failed
                                                           ' with the helper's message. rt(kvp.Key).Value still
                                                           ' names the intended blob.
                                                           If fileBlobResponse.ReturnCode <> 0 Then
                                                               rt(kvp.Key).IsSuccess = False
                                                               rt(kvp.Key).Message = fileBlobResponse.ErrorMessage
                                                           End If
                                                       End If

                                                   End Function)

            ' Sleep between blocks of API requests to avoid rate limits and bulk copy timeouts
            If Not td.IsLast Then
                ' Pauses 45 seconds between blocks but not after the last one. The 600-recipient
                ' example pauses twice, adding 90 seconds.
                Await Task.Delay(TimeSpan.FromSeconds(45))
            End If

        Next

        Return rt
    End Function

    Private Async Function SetPageCountAndMergeDownloadedFiles(runLetterTemplatesResult As SortedDictionary(Of T, MailFuzeResult)) As Task(Of CorePFResult(Of SortedDictionary(Of T, MailFuzeResult)))
        ' Counts pages and merges all entries through AzurePdfMergeHelper in _targetContainer,
        ' passing the transaction ID as a string and Nothing for the two remaining arguments.
        Return Await New AzurePdfMergeHelper(Of T)(_blobService, _targetContainer).MergePdfFilesAndSetPageCount(runLetterTemplatesResult, _transactionID.ToString(), Nothing, Nothing)
    End Function

    Private Async Function SetPageCount(runLetterTemplatesResult As SortedDictionary(Of T, MailFuzeResult)) As Task(Of CorePFResult(Of SortedDictionary(Of T, MailFuzeResult)))
        ' Uses the same helper and container as the merge path, but only sets page counts.
        Return Await New AzurePdfMergeHelper(Of T)(_blobService, _targetContainer).SetPageCount(runLetterTemplatesResult)
    End Function
End Class
