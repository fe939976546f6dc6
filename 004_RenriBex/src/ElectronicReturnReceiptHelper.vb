' Fetches electronic return receipt PDFs for the requested mailing jobs and merges the successful
' ones into one preview PDF named after the transaction. It can also attach them as notes to
' mailing history. Process first creates a per-transaction working directory and downloads
' receipts into it. It then looks up each job's mailing history category through its location and
' records a result per job. It merges the successful PDFs and finally deletes the working
' directory. It returns the merge outcome together with per-job results plus any note-attachment
' results.
Imports System.IO
Imports Alvinex.Core.BlobStorage
Imports Microsoft.Extensions.Logging
Imports Microsoft.Extensions.Logging.Abstractions

Public Class ElectronicReturnReceiptHelper
    Private ReadOnly ERRRequest As ElectronicReturnReceiptRequest
    Private ReadOnly SourceBlobService As IBlobService
    Private ReadOnly TargetBlobService As IBlobService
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
    ''' Not ReadOnly because SetWorkingDir assigns it; Process depends on it being set first.
    ''' </summary>
    Private WorkingDir As String
    Private ReadOnly Logger As ILogger
    Private ReadOnly UseMockPdf As Boolean
    Public Sub New(SourceBlobService As IBlobService, TargetBlobService As IBlobService, TransactionID As Guid, IsIntegrationPartner As Boolean, ConnectionString As String, RentManagerRestURL As String, RentManagerApiToken As String, C2MRestUrl As String, C2MAuthInfo As String, ERRRequest As ElectronicReturnReceiptRequest, ApiResultFailureValue As String, ApiResultSuccessValue As String, FileStorageDirectoryPath As String, Optional UseMockPdf As Boolean = False, Optional logger As ILogger = Nothing)
        Me.SourceBlobService = SourceBlobService
        Me.TargetBlobService = TargetBlobService
        Me.TransactionID = TransactionID
        Me.IsIntegrationPartner = IsIntegrationPartner
        Me.ConnectionString = ConnectionString
        Me.RentManagerRestURL = RentManagerRestURL
        Me.RentManagerApiToken = RentManagerApiToken
        Me.C2MRestUrl = C2MRestUrl
        Me.C2MAuthInfo = C2MAuthInfo
        Me.ERRRequest = ERRRequest
        Me.ApiResultFailureValue = ApiResultFailureValue
        Me.ApiResultSuccessValue = ApiResultSuccessValue
        Me.FileStorageDirectoryPath = FileStorageDirectoryPath
        Me.Logger = If(logger, NullLogger.Instance)
        Me.UseMockPdf = UseMockPdf
    End Sub

    ''' <summary>
    ''' GetMailingHistoryCategoryID maps a location ID to a category ID. It is called once per
    ''' distinct location, not once per job.
    ''' </summary>
    Public Function Process(GetMailingHistoryCategoryID As Func(Of Integer, Integer)) As (PFResult(Of Uri), IList(Of SendMailResult(Of ElectronicReturnReceiptResult)))
        Dim Result As New PFResult(Of Uri)
        Dim electronicReturnReceiptResults As New Dictionary(Of Integer, ElectronicReturnReceiptResult)
        Dim attachErrNotesResults As IList(Of SendMailResult(Of ElectronicReturnReceiptResult)) = Nothing
        Dim workingDirResult = SetWorkingDir()
        ' If the working directory cannot be created, Process returns at once with a failed result
        ' and an empty list, and no receipts are fetched.
        If Not workingDirResult.IsSuccess Then
            Result.Message = workingDirResult.Message
            Return (Result, New List(Of SendMailResult(Of ElectronicReturnReceiptResult)))
        End If

        Try
            Dim mergedLetterFileName As String = String.Concat(TransactionID, ".pdf")
            ' The merged file goes to the "preview" folder, so a repeated transaction ID writes to
            ' the same path.
            Dim mergedLetterFullName As String = Path.Combine(FileStorageDirectoryPath, "preview", mergedLetterFileName)
            Dim c2mErr As New C2MERR.ElectronicReturnReceipt
            Dim jobIDs As IList(Of Integer) = ERRRequest.JobStatuses.Select(Function(x) x.ID).ToList()
            ' errFiles is indexed by job ID below, and a job missing from it throws, which the
            ' Catch turns into the result message.
            Dim errFiles = c2mErr.GetReturnReceipts(C2MRestUrl, C2MAuthInfo, jobIDs, WorkingDir, UseMockPdf, Logger)

            'Get MailingHistoryCategoryID
            Dim c2mJobHelper As New C2MJobHelper
            Dim jobSendMailInfoDT As DataTable = c2mJobHelper.GetJobsSendMailInfo(ConnectionString, jobIDs)

            ' Categories are resolved per location and then fanned out to jobs. With jobs 10 and
            ' 11 both at location 5, the callback runs once for 5, and both jobs get its category.
            ' A job ID repeated in the table makes ToDictionary throw.
            Dim sendBackLocationIDs = jobSendMailInfoDT.AsEnumerable.Select(Function(row) row.Field(Of Integer)("LocationID")).Distinct()
            Dim locationIDC2MIDMap = sendBackLocationIDs.ToDictionary(Function(location) location, Function(location) GetMailingHistoryCategoryID(location))
            Dim c2mIDMailingHistoryCategoryID = jobSendMailInfoDT.AsEnumerable().ToDictionary(Function(row) row.Field(Of Integer)("C2MJobID"), Function(row) locationIDC2MIDMap(row.Field(Of Integer)("LocationID")))

            Dim errPdfForSort = New SortedDictionary(Of LetterRecipients, PFResult(Of FileDefinition))
            ' Letters are numbered from 1 in the order of the successful job statuses only, so
            ' failed receipts leave no gaps.
            Dim letterRecipientNumber As Integer = 1
            For Each jobStatus In ERRRequest.JobStatuses
                Dim errPdf = errFiles(jobStatus.ID)
                ' A job ID that appears twice in the request makes Add throw, which ends the loop.
                electronicReturnReceiptResults.Add(jobStatus.ID, New ElectronicReturnReceiptResult() With {
                                                   .RecipientID = Guid.Empty,
                                                   .Source = Nothing,
                                                   .JobStatus = jobStatus,
                                                   .PreparationResult = errPdf,
                                                   .AttachNotesResult = If(errPdf.IsSuccess, New PFResult, Nothing),
                                                   .MailingHistoryCategoryID = c2mIDMailingHistoryCategoryID(jobStatus.ID)
                                                   })
                If errPdf.IsSuccess Then
                    errPdfForSort.Add(New LetterRecipients() With {
                                      .RecipientID = Guid.NewGuid(),
                                      .LetterRecipientID = letterRecipientNumber
                                      }, New PFResult(Of FileDefinition) With {
                                      .IsSuccess = True,
                                      .Value = New FileDefinition(errPdf.Value, Path.GetFileName(errPdf.Value.LocalPath), errPdf.Value.LocalPath)
                                      })
                    letterRecipientNumber += 1
                End If
            Next

            ' When no receipt succeeded, nothing is merged and Result stays unsuccessful, though
            ' per-job results are still returned.
            If errPdfForSort.Any Then
                Dim mergeHelper As New PdfMergeHelper
                mergeHelper.MergePdfFilesAndSetPageCount(errPdfForSort, mergedLetterFullName)
                Result.IsSuccess = True

                If ERRRequest.AttachElectronicReturnReceipt AndAlso IsIntegrationPartner Then
                    ' Notes are attached only when the request asks for it and the caller is an
                    ' integration partner. GetAwaiter().GetResult() blocks until the work is done
                    ' and rethrows the original exception rather than an AggregateException.
                    attachErrNotesResults = AttachErrNotesToHistory(electronicReturnReceiptResults).GetAwaiter().GetResult()
                End If
            Else
                Result.Message = "No Electronic Return Receipts found."
            End If
        Catch ex As Exception
            Result.Message = $"Error getting Electronic Return Receipt caused by {ex.Message}"
            Logger.LogError(ex, "Electronic Return Receipt Transaction Log: {0}; {1}", TransactionID, Result.Message)
        Finally
            Try
                ' The working directory is deleted whether or not processing succeeded; a failed
                ' delete is only logged, so the merge result stands.
                Directory.Delete(WorkingDir, True)
            Catch ex As Exception
                Logger.LogError(ex, "Electronic Return Receipt Transaction Log: {0}; {1}", TransactionID, ex.Message)
            End Try
        End Try
        ' Each job gets a result built from its download outcome. For example, a failed download
        ' gives ApiResultFailureValue with its error message as the conclusion.
        Dim errResults As IEnumerable(Of SendMailResult(Of ElectronicReturnReceiptResult)) = electronicReturnReceiptResults.Select(Function(x) New SendMailResult(Of ElectronicReturnReceiptResult)() With {
                                                                                                                                .ApiResponse = If(x.Value.PreparationResult.IsSuccess, ApiResultSuccessValue, ApiResultFailureValue),
                                                                                                                                .IsSuccess = x.Value.PreparationResult.IsSuccess,
                                                                                                                                .ItemMessage = $"Merge Electronic Return Receipt Status for {x.Value.JobStatus.RecipientName}",
                                                                                                                                .ConclusionMessage = x.Value.PreparationResult.Message,
                                                                                                                                .Recipient = x.Value
                                                                                                                             }).ToList()
        ' Union drops any attachment result that compares equal to a receipt result, and receipt
        ' results come first.
        Dim combinedResults = (If(errResults, Enumerable.Empty(Of SendMailResult(Of ElectronicReturnReceiptResult))())).Union(If(attachErrNotesResults, Enumerable.Empty(Of SendMailResult(Of ElectronicReturnReceiptResult))())).ToList()
        Return (Result, combinedResults)
    End Function

    Private Function SetWorkingDir() As PFResult
        Dim Result As New PFResult
        ' The path is unique per transaction, so concurrent transactions do not share downloads.
        Dim WorkingDirValue = Path.Combine(FileStorageDirectoryPath, "working", TransactionID.ToString)
        Try
            If Not Directory.Exists(WorkingDirValue) Then
                Directory.CreateDirectory(WorkingDirValue)
            End If
            WorkingDir = WorkingDirValue
            Result.IsSuccess = True
        Catch ex As Exception
            Result.Message = $"Error creating working directory {WorkingDirValue} caused by {ex.Message}."
            Logger.LogError(ex, "MailStatus Transaction Log: {0}; Error creating working directory {1}; {3}", TransactionID, WorkingDirValue, ex.Message)
            Result.IsSuccess = False
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Passes every job result, failed ones included, to the shared attachment helper under the
    ''' "Electronic Return Receipt" label. The results are written with the target blob service and
    ''' the Rent Manager settings.
    ''' </summary>
    Private Async Function AttachErrNotesToHistory(returnReceiptResults As IDictionary(Of Integer, ElectronicReturnReceiptResult)) As Task(Of IList(Of SendMailResult(Of ElectronicReturnReceiptResult)))
        Dim attachNoteHelper As New MailStatusAttachmentHelper(
                                    Of ElectronicReturnReceiptResult)(
                                    TargetBlobService,
                                    TransactionID,
                                    ConnectionString,
                                    RentManagerRestURL,
                                    RentManagerApiToken,
                                    ApiResultFailureValue,
                                    ApiResultSuccessValue,
                                    "Electronic Return Receipt",
                                    Nothing)
        Dim attachNotesOutcome As List(Of SendMailResult(Of ElectronicReturnReceiptResult)) = Await attachNoteHelper.Process(returnReceiptResults)
        Return attachNotesOutcome
    End Function
End Class
