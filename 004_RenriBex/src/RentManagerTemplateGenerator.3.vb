' Builds letters for a list of recipients and turns them into PDF blobs ready for sending. Run
' drives the flow: RunLetterTemplates calls the subclass's RunTemplate and maps each returned
' letter to one recipient. DownloadRunLetterTemplatesFiles then copies each letter's file into
' blob storage. Files are rescaled if their dimensions are invalid, page counts are set with an
' optional merge, and zero-page letters are flagged. Results stay in SortedDictionary instances
' keyed by LetterRecipients, so Run's casts rely on the public methods returning that concrete
' type.
Imports System.Net
Imports Alvinex.Core
Imports Alvinex.Core.BlobStorage
Imports Alvinex.Core.Models.MailFuze
Imports Alvinex.Core.Models.Utilities.PdfUtilities
Imports Microsoft.Extensions.Logging


''' <summary>
''' This is an abstract class which supplies the common logic for generating letters using Rent Manager.
''' </summary>
Public MustInherit Class RentManagerTemplateGenerator
    ''' <summary>
    ''' Only stores its arguments. When letterTemplateType is Nothing or does not parse to a
    ''' RentManagerLetterPartType, RunLetterTemplates matches results by LetterRecipientID instead
    ''' of AlternateEntityID.
    ''' </summary>
    Public Sub New(blobService As IBlobService,
                   rentManagerRestURL As String,
                   apiToken As String,
                   transactionID As Guid,
                   documentDimensionsConstraints As DocumentDimensionsConstraints,
                   azureTargetPath As AzureFileDefinition,
                   sourceContainer As String,
                   targetContainer As String,
                   recipients As IEnumerable(Of LetterRecipients),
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
    ''' Set only in the constructor and read by the download, rescaling and merge steps.
    ''' _transactionID is passed as a string to the merge helper, and _azureTargetPath supplies the
    ''' container and folder for downloaded files.
    ''' </summary>
    Protected ReadOnly _blobService As IBlobService
    Protected ReadOnly _rentManagerRestURL As String
    Protected ReadOnly _apiToken As String
    Protected ReadOnly _documentDimensionsConstraints As DocumentDimensionsConstraints
    Protected ReadOnly _azureTargetPath As AzureFileDefinition
    Protected ReadOnly _sourceContainer As String
    Protected ReadOnly _targetContainer As String
    Protected ReadOnly _batchSize As Integer
    Protected ReadOnly _maxDegreeOfParallelism As Integer
    Protected ReadOnly _transactionID As Guid
    Protected ReadOnly _logger As ILogger
    Protected ReadOnly _letterTemplateType As String

    ''' <summary>
    ''' Every recipient here gets a key in the result dictionaries, whether or not a letter comes
    ''' back for it.
    ''' </summary>
    Protected Property Recipients As IEnumerable(Of LetterRecipients)


    ''' <summary>
    ''' This is an abstract method. It needs to be implemented by inheriting classes to get the required RunLetter result.
    ''' </summary>
    Protected MustOverride Function RunTemplate() As IList(Of PFDataResponse(Of RunLetterUniversalResponse))

    ''' <summary>
    ''' Run the run letter template functionality to create the initial  content
    ''' </summary>
    Public Function RunLetterTemplates() As IDictionary(Of LetterRecipients, PFResult(Of RunLetterUniversalResponse))
        Dim sentEmailLogs As New Letters()
        ' Each response carries a return code and, on success, a list of per-entity letter
        ' results.
        Dim letterTemplateResponses As IList(Of PFDataResponse(Of RunLetterUniversalResponse)) = Me.RunTemplate()


        Dim runLetterTemplatesResult = New SortedDictionary(Of LetterRecipients, PFResult(Of RunLetterUniversalResponse)) _
            (Recipients.ToDictionary(Function(x) x, Function(y) DirectCast(Nothing, PFResult(Of RunLetterUniversalResponse))))


        ' Only the first failed response's message is kept; later failures are ignored.
        Dim hasErrors = False
        Dim errorMessage As PFResult(Of RunLetterUniversalResponse) = Nothing

        For Each runLetterTemplate In letterTemplateResponses
            If runLetterTemplate.ReturnCode = 0 Then
                For Each letterResult In runLetterTemplate.ValueList
                    Dim entityId = letterResult.EntityKeyID
                    Dim fileUrl = letterResult.URL
                    ' An entity ID below 1 aborts the whole run with an exception instead of
                    ' failing one recipient.
                    If entityId < 1 Then
                        Throw New KeyNotFoundException($"Rent Manager returned a RunLetterTemplate result with an unknown Entity ID '{entityId}'.")
                    End If

                    Dim recipient As LetterRecipients = Nothing

                    'Sometime the pages of a letter with multiple owners/tenants is separated... 
                    'The alt letter goes to the "names on the mortgage" (i.e. owners); "Residents" (tenant) gets regular letter
                    'Should support case where multiples of both types of letter are generated and sent to separate recipients
                    Dim letterTemplateTypeEnum As RentManagerLetterPartType
                    ' In AltPage mode, results match AlternateEntityID; a missing ID becomes 0 and
                    ' can never match because IDs below 1 were rejected above. Otherwise a result
                    ' goes to the first recipient with that LetterRecipientID whose RecipientID
                    ' has no result yet. For example, recipients A (RecipientID 1) and B
                    ' (RecipientID 2) both have LetterRecipientID 7: the first result for 7 fills
                    ' A, and the second skips A and fills B. AltPage mode has no such skip, so a
                    ' repeated ID overwrites the same entry.
                    If [Enum].TryParse(_letterTemplateType, letterTemplateTypeEnum) AndAlso letterTemplateTypeEnum = RentManagerLetterPartType.AltPage Then
                        recipient = Recipients.FirstOrDefault(Function(x) x.RecipientInfo.AlternateEntityID.GetValueOrDefault() = entityId)
                    Else
                        recipient = Recipients.FirstOrDefault(Function(x) x.LetterRecipientID = entityId AndAlso Not runLetterTemplatesResult.Any(Function(y) y.Key.RecipientID = x.RecipientID And y.Value IsNot Nothing))
                    End If

                    If recipient Is Nothing Then
                        Throw New KeyNotFoundException($"Rent Manager returned a RunLetterTemplate result for Entity ID '{entityId}'. That id was not in the given recipient list.")
                    End If

                    ' The URL is checked in order: null, then empty, then not an absolute URI. A
                    ' relative link such as "files/a.pdf" fails the last test. A failure only
                    ' marks this recipient, with a message and no IsSuccess.
                    Dim errorMsg As String = Nothing
                    If fileUrl Is Nothing Then
                        errorMsg = "No file link returned in RunLetterTemplate result."
                    ElseIf String.IsNullOrEmpty(letterResult.URL) Then
                        errorMsg = "File link returned an empty URL in RunLetterTemplate result."
                    ElseIf Not Uri.IsWellFormedUriString(letterResult.URL, UriKind.Absolute) Then
                        errorMsg = "File link returned an invalid URL in RunLetterTemplate result."
                    End If
                    If Not String.IsNullOrEmpty(errorMsg) Then
                        runLetterTemplatesResult(recipient) = New PFResult(Of RunLetterUniversalResponse) With {
                            .Message = errorMsg
                        }
                    Else
                        runLetterTemplatesResult(recipient) = New PFResult(Of RunLetterUniversalResponse) With {
                            .IsSuccess = True,
                            .Value = New RunLetterUniversalResponse() With {
                                .FileName = letterResult.FileName,
                                .URL = fileUrl
                            }
                        }
                    End If
                Next
            ElseIf Not hasErrors Then
                ' The failed response's error text is kept once and applied to all recipients
                ' after the loop.
                errorMessage = New PFResult(Of RunLetterUniversalResponse) With {.Message = runLetterTemplate.ErrorMessage}
                hasErrors = True
            End If

        Next

        ' Any failed response overrides every recipient's entry, including ones that already
        ' succeeded. All entries then share the single errorMessage instance.
        If hasErrors Then
            Dim recipientKeys = runLetterTemplatesResult.Keys
            If recipientKeys.Count > 0 Then
                For letterCounter = 0 To recipientKeys.Count - 1
                    If runLetterTemplatesResult.ContainsKey(recipientKeys(letterCounter)) Then
                        runLetterTemplatesResult(recipientKeys(letterCounter)) = errorMessage
                    End If
                Next
            End If

        End If
        ' Returned as a SortedDictionary, which the DirectCast in Run depends on.
        Return runLetterTemplatesResult
    End Function

    Public Async Function Run(ByVal mergeLetters As Boolean) As Task(Of SortedDictionary(Of LetterRecipients, RentManagerResult))
        Dim runLetterTemplatesResultAsDictionary = DirectCast(Me.RunLetterTemplates(), SortedDictionary(Of LetterRecipients, PFResult(Of RunLetterUniversalResponse)))

        ' The cast holds because DownloadRunLetterTemplatesFiles builds a SortedDictionary.
        Dim runLetterTemplatesResult = DirectCast(Await DownloadRunLetterTemplatesFiles(runLetterTemplatesResultAsDictionary), SortedDictionary(Of LetterRecipients, RentManagerResult))

        ' When the constraints report invalid dimensions, each successful file is copied to a blob
        ' with the "_alt" postfix and the copy is scaled, five at a time. The original blob is
        ' left as downloaded, and the result is repointed at the scaled copy. Only the Value
        ' property of existing entries changes, so no keys are added or removed during the
        ' parallel loop.
        If Not _documentDimensionsConstraints.ValidDocumentDimensions Then
            Await runLetterTemplatesResult.ForEachAsyncForVbNet(5, Async Function(letterTemplateResult As KeyValuePair(Of LetterRecipients, RentManagerResult))
                                                                       If letterTemplateResult.Value.IsSuccess Then
                                                                           Dim sourceFile As AzureFileDefinition = letterTemplateResult.Value.Value
                                                                           Dim rescaledFile = sourceFile.CloneDefinitionWithPostfix("_alt")
                                                                           Await Me._blobService.CopyAsync(New CopyBlobRequest(sourceFile, rescaledFile), Threading.CancellationToken.None)
                                                                           Dim rescalingHelper = New PdfDocumentRescalingHelper(Me._blobService, Me._documentDimensionsConstraints.TargetDocumentDimensions.DocumentWidth, Me._documentDimensionsConstraints.TargetDocumentDimensions.DocumentHeight, Me._documentDimensionsConstraints.ResizePermitted)
                                                                           Await rescalingHelper.Scale(New DownloadBlobRequest(rescaledFile), Nothing)
                                                                           runLetterTemplatesResult(letterTemplateResult.Key).Value = rescaledFile
                                                                       End If
                                                                   End Function)
        End If

        Dim mergeResult As PFResult(Of SortedDictionary(Of LetterRecipients, RentManagerResult))

        ' mergeLetters chooses between merging all files and only setting page counts; both paths
        ' go through the same helper class.
        If mergeLetters Then
            mergeResult = Await SetPageCountAndMergeDownloadedFiles(runLetterTemplatesResult)
        Else
            mergeResult = Await SetPageCount(runLetterTemplatesResult)
        End If


        ' A failed merge or page count leaves the results as they were, and its message is not
        ' copied into any entry.
        If mergeResult.IsSuccess Then
            runLetterTemplatesResult.MergeWith(mergeResult.Value, False)   'update result


        End If

        ' A success with a page count of 0 is turned into a failure tagged CollateFile, so callers
        ' see which stage rejected it.
        For Each letterTemplateResult In runLetterTemplatesResult
            If letterTemplateResult.Value.IsSuccess AndAlso (letterTemplateResult.Value.Value.PageCount = 0) Then
                letterTemplateResult.Value.IsSuccess = False
                letterTemplateResult.Value.Message = "Rent Manager Returned a Zero Page PDF. Check for missing owner information or incomplete address information."
                letterTemplateResult.Value.Status = RentManagerResult.RentManagerStatus.CollateFile
            End If
        Next
        Return runLetterTemplatesResult
    End Function

    ''' <summary>
    ''' Copies success and message from each template result into a new RentManagerResult with
    ''' status RunTemplate. Successful entries are then downloaded into blob storage. Downloads run
    ''' in batches of 250, up to five at once, with a 45-second pause between batches but none after
    ''' the last. For example, 600 entries in groups of 250, 250 and 100 add two pauses, 90 seconds
    ''' in all.
    ''' </summary>
    Public Async Function DownloadRunLetterTemplatesFiles(runLetterTemplatesResult As IDictionary(Of LetterRecipients, PFResult(Of RunLetterUniversalResponse))) As Task(Of IDictionary(Of LetterRecipients, RentManagerResult))

        Dim newPool = New RentManagerAPIHelper
        Dim downloadLetterResult As New SortedDictionary(Of LetterRecipients, RentManagerResult) _
                                  (runLetterTemplatesResult.ToDictionary(Function(x) x.Key, Function(y) New RentManagerResult With {.IsSuccess = y.Value.IsSuccess, .Message = y.Value.Message, .Status = RentManagerResult.RentManagerStatus.RunTemplate}))
        ' The concurrent downloads share WebClient instances through this pool; each download
        ' takes a client and returns it after the call.
        Dim clientPool As ObjectPool(Of WebClient) = New ObjectPool(Of WebClient)(Function() New WebClient())

        Dim batchedObjectList = runLetterTemplatesResult.Batch(250)
        For Each nestedListItem In batchedObjectList.Detailed
            Dim nestedList = nestedListItem.Value

            Await nestedList.ForEachAsyncForVbNet(5, Async Function(kvp As KeyValuePair(Of LetterRecipients, PFResult(Of RunLetterUniversalResponse)))

                                                         If kvp.Value.IsSuccess Then
                                                             Dim entityFileUrl = kvp.Value.Value.URL
                                                             Dim entityFileName = kvp.Value.Value.FileName
                                                             ' Status moves to DownloadFile before the attempt,
                                                             ' so a failed download keeps that status and points
                                                             ' to this stage.
                                                             downloadLetterResult(kvp.Key).Status = RentManagerResult.RentManagerStatus.DownloadFile
                                                             ' The blob name is the target folder joined with the
                                                             ' file name returned for the letter, so two letters
                                                             ' with the same FileName map to the same blob.
                                                             downloadLetterResult(kvp.Key).Value = New AzureFileDefinition(Me._azureTargetPath.Container, IO.Path.Combine(Me._azureTargetPath.Blob, entityFileName), Nothing, Nothing) With
                                                                                                        {
                                                                                                        .ContentType = System.Net.Mime.MediaTypeNames.Application.Pdf
                                                                                                        }
                                                             Dim client As WebClient = clientPool.GetObject

                                                             Dim finalRetryResponseTask As PFDataResponse = Await newPool.CreateAzureBlobFromRentManagerUrlAsync(Me._blobService, entityFileUrl.ToString, downloadLetterResult(kvp.Key).Value, Me._apiToken, client, _logger)
                                                             clientPool.PutObject(client)

                                                             ' A non-zero return code marks only this recipient
                                                             ' as failed, with the helper's error text; other
                                                             ' downloads continue.
                                                             If finalRetryResponseTask.ReturnCode <> 0 Then
                                                                 downloadLetterResult(kvp.Key).IsSuccess = False
                                                                 downloadLetterResult(kvp.Key).Message = finalRetryResponseTask.ErrorMessage
                                                             End If
                                                         End If
                                                     End Function)
            ' IsLast prevents a useless wait after the final batch.
            If Not nestedListItem.IsLast Then Await Threading.Tasks.Task.Delay(TimeSpan.FromSeconds(45))
        Next
        Return downloadLetterResult
    End Function

    ''' <summary>
    ''' Merges the downloaded PDFs in _targetContainer and sets page counts, passing the transaction
    ''' ID as a string to the helper.
    ''' </summary>
    Private Async Function SetPageCountAndMergeDownloadedFiles(runLetterTemplatesResult As SortedDictionary(Of LetterRecipients, RentManagerResult)) As Task(Of PFResult(Of SortedDictionary(Of LetterRecipients, RentManagerResult)))

        Dim azurePdfMergeHelper = New AzurePdfMergeHelper(Me._blobService, Me._targetContainer)


        Return Await azurePdfMergeHelper.MergePdfFilesAndSetPageCount(runLetterTemplatesResult, Me._transactionID.ToString())

    End Function

    ''' <summary>
    ''' Sets page counts on the downloaded files without merging them; uses the same helper and
    ''' container as the merge path.
    ''' </summary>
    Private Async Function SetPageCount(runLetterTemplatesResult As SortedDictionary(Of LetterRecipients, RentManagerResult)) As Task(Of PFResult(Of SortedDictionary(Of LetterRecipients, RentManagerResult)))

        Dim azurePdfMergeHelper = New AzurePdfMergeHelper(Me._blobService, Me._targetContainer)


        Return Await azurePdfMergeHelper.SetPageCount(runLetterTemplatesResult)

    End Function

End Class
