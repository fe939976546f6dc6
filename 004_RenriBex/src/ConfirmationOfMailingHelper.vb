' Builds one confirmation-of-mailing preview PDF for the jobs in a request and, when asked,
' attaches the per-job results to mailing history. Process first creates a working folder for the
' transaction. It then generates a confirmation PDF per job through pooled Mail objects, and
' fetches each job's original letter or job proof through pooled AppendLetterHelper objects. It
' merges each pair and then merges every successful letter file into the preview. WorkingDir is
' shared state that SetWorkingDir must set before any file is written, and the Finally block
' deletes it.
#Region " Imports "

Imports Alvinex.Core.BlobStorage
Imports Microsoft.Extensions.Logging
Imports Microsoft.Extensions.Logging.Abstractions
Imports System.Collections.Concurrent
Imports System.IO

#End Region 'Imports

Public Class ConfirmationOfMailingHelper

#Region "Fields"

    Private ReadOnly CoMRequest As ConfirmationOfMailingRequest
    Private ReadOnly TransactionID As Guid
    Private ReadOnly IsIntegrationPartner As Boolean
    Private ReadOnly FileStorageDirectoryPath As String
    Private ReadOnly ConnectionString As String
    Private ReadOnly C2MRestUrl As String
    Private ReadOnly C2MAuthInfo As String
    Private ReadOnly RentManagerRestURL As String
    Private ReadOnly RentManagerApiToken As String
    Private ReadOnly ApiResultFailureValue As String
    Private ReadOnly ApiResultSuccessValue As String
    ''' <summary>
    ''' Not ReadOnly because SetWorkingDir assigns it after construction; the job lambdas and the
    ''' cleanup in Process read it.
    ''' </summary>
    Private WorkingDir As String

    Private ReadOnly Logger As ILogger
    Private ReadOnly UseMockPdf As Boolean

#End Region

#Region "Properties"

    Public ReadOnly Property SourceBlobService As IBlobService
    Public ReadOnly Property TargetBlobService As IBlobService

#End Region

#Region "Constructor"

    Public Sub New(SourceBlobService As IBlobService, TargetBlobService As IBlobService, TransactionID As Guid,
                   IsIntegrationPartner As Boolean, ConnectionString As String, RentManagerRestURL As String,
                   RentManagerApiToken As String, C2MRestUrl As String, C2MAuthInfo As String,
                   CoMRequest As ConfirmationOfMailingRequest, ApiResultFailureValue As String,
                   ApiResultSuccessValue As String, FileStorageDirectoryPath As String, Optional UseMockPdf As Boolean = False,
                   Optional logger As ILogger = Nothing)
        Me.SourceBlobService = SourceBlobService
        Me.TargetBlobService = TargetBlobService
        Me.TransactionID = TransactionID
        Me.IsIntegrationPartner = IsIntegrationPartner
        Me.ConnectionString = ConnectionString
        Me.RentManagerRestURL = RentManagerRestURL
        Me.RentManagerApiToken = RentManagerApiToken
        Me.C2MRestUrl = C2MRestUrl
        Me.C2MAuthInfo = C2MAuthInfo
        Me.CoMRequest = CoMRequest
        Me.ApiResultFailureValue = ApiResultFailureValue
        Me.ApiResultSuccessValue = ApiResultSuccessValue
        Me.FileStorageDirectoryPath = FileStorageDirectoryPath

        ' Falls back to a no-op logger, so the logging calls below never need a null check.
        Me.Logger = If(logger, NullLogger.Instance)
        Me.UseMockPdf = UseMockPdf
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Builds FileStorageDirectoryPath\working\&lt;TransactionID&gt; and assigns WorkingDir only
    ''' once the folder exists. On failure WorkingDir keeps its earlier value, which is Nothing on a
    ''' new instance.
    ''' </summary>
    Private Function SetWorkingDir() As PFResult
        Dim processResult As New PFResult
        Dim tempWorkingDir As String = Path.Combine(FileStorageDirectoryPath, "working", TransactionID.ToString())
        Try
            If Not Directory.Exists(tempWorkingDir) Then
                Directory.CreateDirectory(tempWorkingDir)
            End If
            WorkingDir = tempWorkingDir
            processResult.IsSuccess = True
        Catch ex As Exception
            processResult.Message = String.Format("Error creating working directory {0} caused by {1}.", tempWorkingDir, ex.Message)
            Logger.LogError(ex, "MailStatus Transaction Log: {0}; Error creating working directory {1}; {3}", TransactionID, tempWorkingDir, ex.Message)
            processResult.IsSuccess = False
        End Try
        Return processResult
    End Function

    ''' <summary>
    ''' The callback maps a location ID to a mailing-history category ID. The result pairs the
    ''' preview file outcome with one SendMailResult per generated job, plus any history-attachment
    ''' results.
    ''' </summary>
    Public Async Function Process(GetMailingHistoryCategoryID As Func(Of Integer, Integer)) As Task(Of (PFResult(Of Uri), IList(Of SendMailResult(Of ConfirmationOfMailingResult))))
        Dim confirmationOfMailingResultUri As New PFResult(Of Uri)
        Dim confirmationOfMailingResults As New Dictionary(Of Integer, ConfirmationOfMailingResult)
        Dim confirmationOfMailingResults2 As IList(Of SendMailResult(Of ConfirmationOfMailingResult)) = Nothing
        Dim result As PFResult
        result = SetWorkingDir()
        If Not result.IsSuccess Then
            confirmationOfMailingResultUri.Message = result.Message
            ' Returns before the Try, so the Finally cleanup never runs against a working folder
            ' that was not set.
            Return (confirmationOfMailingResultUri, New List(Of SendMailResult(Of ConfirmationOfMailingResult)))
        End If
        Try
            Dim c2mJobHelper As New C2MJobHelper
            Dim pdfFileName As String = $"{TransactionID}.pdf"
            ' The preview lives under "preview", not under the working folder, so the recursive
            ' delete in Finally leaves it in place.
            Dim pdfFilePath As String = Path.Combine(FileStorageDirectoryPath, "preview", pdfFileName)
            Dim jobIdList As IList(Of Integer) = CoMRequest.JobStatuses.Select(Function(x) x.ID).ToList()
            Dim locationData = c2mJobHelper.GetJobsSendMailInfo(ConnectionString, jobIdList)
            ' Keys the query rows by C2MJobID. A duplicate job ID in the rows makes ToDictionary
            ' throw, and the outer Catch handles that.
            Dim jobSendMailInfos As IDictionary(Of Integer, SendMail.SendMailItem) = locationData.AsEnumerable().ToDictionary(Function(row) row.Field(Of Integer)("C2MJobID"), Function(row) New SendMail.SendMailItem() With {.ID = row.Field(Of Guid)("ID"), .CreatedOn = row.Field(Of DateTime)("CreatedOn"), .LocationID = row.Field(Of Integer)("LocationID")})
            Dim locationIds As IEnumerable(Of Integer) = jobSendMailInfos.Select(Function(x) x.Value.LocationID).Distinct
            ' Calls the category callback once per distinct location. For example, jobs 10 and 11
            ' at location 3 and job 12 at location 4 produce two calls, not three.
            Dim categoryIds As Dictionary(Of Integer, Integer) = locationIds.ToDictionary(Function(location) location, Function(location) GetMailingHistoryCategoryID(location))
            ' Re-keys categories by job ID. A job with no location row is missing here, and the
            ' later lookup for it throws into the outer Catch.
            Dim mailingHistoryCategoryIDDict As IDictionary(Of Integer, Integer) = jobSendMailInfos.ToDictionary(Function(x) x.Key, Function(x) categoryIds(x.Value.LocationID))
            ' The pool hands each job its own Mail while it is in use, and GetMail creates a new
            ' one when the pool is empty.
            Dim mailPool As New ObjectPool(Of Mail)(AddressOf Me.GetMail)
            ' Concurrent because the job lambdas may add entries at the same time. TryAdd keeps
            ' only the first entry for a repeated job ID.
            Dim processAttachNotesResult As New ConcurrentDictionary(Of Integer, PFResult(Of Uri))
            Await jobIdList.ForEachAsyncForVbNet(5, Async Function(jobId)
                                                        Dim mail = mailPool.GetObject()
                                                        ' Each job gets its own file name, e.g. job 42
                                                        ' writes tmpCOM_<TransactionID>#42.pdf, so parallel
                                                        ' writes never share a file.
                                                        Dim fileName = $"tmpCOM_{TransactionID}#{jobId.ToString()}.pdf"
                                                        Dim filePath = Path.Combine(WorkingDir, fileName)
                                                        Dim pdfFileResult As PFResult
                                                        Using pdfFile = New FileStream(filePath, FileMode.Create), response As New MemoryStream
                                                            pdfFileResult = mail.GenerateConfirmationOfMailing(response, C2MRestUrl, C2MAuthInfo, jobId)
                                                            ' The generator leaves the stream positioned at its
                                                            ' end, so it is rewound first; without this
                                                            ' CopyToAsync would copy nothing.
                                                            response.Position = 0
                                                            Await response.CopyToAsync(pdfFile)
                                                            ' Recorded even when generation failed, carrying
                                                            ' IsSuccess False and the message. The loop below
                                                            ' skips those jobs.
                                                            processAttachNotesResult.TryAdd(jobId, New PFResult(Of Uri) With {.IsSuccess = pdfFileResult.IsSuccess, .Message = pdfFileResult.Message, .Value = New Uri(filePath)})
                                                        End Using
                                                        mailPool.PutObject(mail)
                                                    End Function)

            Dim appendLetterPool As New ObjectPool(Of AppendLetterHelper)(AddressOf GetAppendLetterHelper)
            Dim sanitizeLetterMerge As New StreamPdfMergeHelper()
            Dim pdfMerge As New PdfMergeHelper

            ' Dictionary that holds the file definitions of the merged documents
            Dim pdfFiles As New SortedDictionary(Of LetterRecipients, PFResult(Of FileDefinition))
            ' Counts only jobs whose confirmation was generated, so successful jobs get 1, 2, 3…
            ' in request order, with no gaps left by failed jobs.
            Dim currentLetterRecipientID As Integer = 1

            ' Iterate the job statuses of the request.
            For Each jobStatus As JobStatusRequest In CoMRequest.JobStatuses
                ' Every requested job has an entry, because jobIdList was built from the same
                ' JobStatuses list.
                Dim pdfFileResult = processAttachNotesResult(jobStatus.ID)
                ' If the confirmation was generated, get an appendLetterHelper from the pool and process the original letter,
                ' then merge it with the confirmation and add the file to the list of pdfFiles.
                If pdfFileResult.IsSuccess Then
                    Dim appendLetterHelper As AppendLetterHelper = appendLetterPool.GetObject()
                    Dim appendLetterFileName = $"COM_{TransactionID}#{jobStatus.ID.ToString()}.pdf"
                    Dim appendLetterFilePath = Path.Combine(WorkingDir, appendLetterFileName)
                    Dim appendLetterFiles As PFResult
                    Using appendLetterFile = New FileStream(appendLetterFilePath, FileMode.Create), appendLetterResult As New MemoryStream
                        ' Each job gets its own merge request, with AttachLetter forced to True
                        ' and the remaining options copied from the incoming request.
                        appendLetterFiles = Await appendLetterHelper.ProcessOriginalLetterOrSanitizeJobProof(SourceBlobService, appendLetterResult, jobStatus,
                                                                                   New MailStatusMergeLetterRequest With {.AttachLetter = True, .EmbedTrackingNumber = CoMRequest.EmbedTrackingNumber, .JobStatuses = CoMRequest.JobStatuses, .HorizontalAlignment = CoMRequest.HorizontalAlignment, .VerticalAlignment = CoMRequest.VerticalAlignment}, jobSendMailInfos)
                        appendLetterResult.Position = 0
                        Await appendLetterResult.CopyToAsync(appendLetterFile)
                    End Using

                    ' The helper goes back to the pool as soon as its output is written, so the
                    ' next job can reuse it.
                    appendLetterPool.PutObject(appendLetterHelper)

                    ' Both files are reopened only after the writing streams above are disposed,
                    ' so their contents are complete and no write handle is still open.
                    Using mergedFile = New FileStream(pdfFileResult.Value.LocalPath, FileMode.Open),
                      letterBodyFile = New FileStream(appendLetterFilePath, FileMode.Open)
                        sanitizeLetterMerge.MergePdfStreamsAndSetPageCount(mergedFile, letterBodyFile)
                    End Using
                    Dim uri As New Uri(appendLetterFilePath)
                    ' The letter file, not the temporary confirmation file, is what goes into the
                    ' preview merge; RecipientID is a fresh random Guid per entry.
                    pdfFiles.Add(New LetterRecipients With {.RecipientID = Guid.NewGuid(), .LetterRecipientID = currentLetterRecipientID}, New PFResult(Of FileDefinition) With {.IsSuccess = True, .Value = New FileDefinition(uri, Path.GetFileName(uri.LocalPath), uri.LocalPath)})

                    ' Keyed by job ID for the history step and the final result list; the category
                    ' comes from the job-to-category map built above.
                    confirmationOfMailingResults.Add(jobStatus.ID, New ConfirmationOfMailingResult With {.RecipientID = Guid.Empty, .Source = Nothing, .JobStatus = jobStatus, .PreparationResult = New PFResult(Of Uri) With {.IsSuccess = True, .Value = uri}, .AttachNotesResult = If(pdfFileResult.IsSuccess, New PFResult(), Nothing), .MailingHistoryCategoryID = mailingHistoryCategoryIDDict(jobStatus.ID)})
                    currentLetterRecipientID += 1
                End If
            Next

            ' With no generated job, no preview is produced and the URI result carries only a
            ' message.
            If pdfFiles.Any() Then
                ' If any files were merged successfully, merge them into the preview file
                pdfMerge.MergePdfFilesAndSetPageCount(pdfFiles, pdfFilePath)
                confirmationOfMailingResultUri.IsSuccess = True

                ' History attachment happens only when the request asks for it and the caller is
                ' an integration partner.
                If CoMRequest.AttachConfirmationOfMailing AndAlso IsIntegrationPartner Then
                    confirmationOfMailingResults2 = Await AttachComNotesToHistory(confirmationOfMailingResults)
                End If

            Else
                confirmationOfMailingResultUri.Message = "Confirmation of Mailing was not generated."
            End If

        Catch ex As Exception
            ' Results added before the exception are still returned below, so a partial batch
            ' still reports the jobs that succeeded.
            confirmationOfMailingResultUri.Message = $"Error getting Confirmation of Mailing caused by {ex.Message}"
            Logger.LogError(ex, "Confirmation of Mailing Transaction Log: {TransactionID}; {Message}", TransactionID, confirmationOfMailingResultUri.Message)
        Finally
            'Cleanup work directory
            Try
                ' The recursive delete removes every temporary and per-job letter file. A failed
                ' delete is only logged and does not change the returned results.
                Directory.Delete(WorkingDir, True)
            Catch delEx As Exception
                Logger.LogError(delEx, "Confirmation of Mailing Transaction Log: {TransactionID}; {Message}", TransactionID, delEx.Message)
            End Try
        End Try

        ' Return files to post to frontend.
        Dim mailResult = confirmationOfMailingResults.Select(Function(x) New SendMailResult(Of ConfirmationOfMailingResult) With {
            .ApiResponse = If(x.Value.PreparationResult.IsSuccess, ApiResultSuccessValue, ApiResultFailureValue),
            .IsSuccess = x.Value.PreparationResult.IsSuccess,
            .ItemMessage = $"Merge Confirmation of Mailing Status for {x.Value.JobStatus.RecipientName}",
            .ConclusionMessage = x.Value.PreparationResult.Message,
            .Recipient = x.Value
        }).ToList()
        ' mailResult comes from ToList and so is never Nothing; the fallback only guards the
        ' Union.
        Dim combinedList As IEnumerable(Of SendMailResult(Of ConfirmationOfMailingResult)) = If(mailResult, Enumerable.Empty(Of SendMailResult(Of ConfirmationOfMailingResult)))
        Dim additionalList As IEnumerable(Of SendMailResult(Of ConfirmationOfMailingResult)) = If(confirmationOfMailingResults2, Enumerable.Empty(Of SendMailResult(Of ConfirmationOfMailingResult)))
        ' Union keeps the local results first, then adds the attachment results not already
        ' present, dropping duplicates.
        Dim uniqueUnion = combinedList.Union(additionalList).ToList()
        Return (confirmationOfMailingResultUri, uniqueUnion)
    End Function

    Private Function GetMail() As Mail
        Return New Mail(Logger)
    End Function

    Private Function GetAppendLetterHelper() As AppendLetterHelper
        ' Each pooled helper is built with the transaction's C2M settings and
        ' TrackingType.Tracing.
        Return New AppendLetterHelper(TransactionID, C2MRestUrl, C2MAuthInfo, TrackingType.Tracing, Logger)
    End Function

    ''' <summary>
    ''' Hands the job-keyed results to the shared attachment helper, labelled "Confirmation of
    ''' Mailing", and returns its per-job results unchanged.
    ''' </summary>
    Private Async Function AttachComNotesToHistory(returnReceiptResults As IDictionary(Of Integer, ConfirmationOfMailingResult)) As Task(Of IList(Of SendMailResult(Of ConfirmationOfMailingResult)))
        Dim mailStatusAttachmentHelper As New MailStatusAttachmentHelper(Of ConfirmationOfMailingResult)(TargetBlobService,
                                                                                                         TransactionID,
                                                                                                         ConnectionString,
                                                                                                         RentManagerRestURL,
                                                                                                         RentManagerApiToken,
                                                                                                         ApiResultFailureValue,
                                                                                                         ApiResultSuccessValue,
                                                                                                         "Confirmation of Mailing",
                                                                                                         Nothing)
        Dim mailStatusResults As List(Of SendMailResult(Of ConfirmationOfMailingResult))
        mailStatusResults = Await mailStatusAttachmentHelper.Process(returnReceiptResults)
        Return mailStatusResults
    End Function

#End Region

End Class
