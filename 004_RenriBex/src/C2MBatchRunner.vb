' Turns a set of already-rendered letters into one Click2Mail batch and reports how far the upload
' got. Run builds one batch job per successfully rendered recipient, giving each its page range
' within a single shared PDF and its own address. It then hands the job list to
' CreateAndSubmitBatch, which drives C2MBatchApi through create, XML build, XML upload, PDF
' upload, submit and status check in that order. GetBatchStatus repeats only the final status
' check for an existing batch ID. Results come back in C2MBatchResults, whose CurrentBatchStep
' shows the last step that was started.
Imports Alvinex.Core.BlobStorage
Imports Alvinex.Core.Models.SendMail
Imports Microsoft.Extensions.Logging
Imports Microsoft.Extensions.Logging.Abstractions

Public Class C2MBatchRunner
    Dim _logger As ILogger
    Dim _restUrl As String = ""
    Dim _username As String = ""
    Dim _password As String = ""
    Dim _appSignature As String = ""

    Public Sub New(restUrl As String, username As String, pw As String, appSignature As String, Optional logger As ILogger = Nothing)
        ' Falls back to NullLogger so the later LogError calls never need a null check.
        _logger = If(logger, NullLogger.Instance)
        _restUrl = restUrl
        _username = username
        _password = pw
        _appSignature = appSignature
    End Sub

    ''' <summary>
    ''' Recipients whose PFResult failed get no job and do not advance the page counter or the
    ''' timestamp. The page ranges therefore assume that the PDF at sourceFilePath holds only the
    ''' successful letters, back to back, in the dictionary's enumeration order.
    ''' </summary>
    Public Function Run(Of T As PFResult(Of AzureFileDefinition))(
             sourceFilePath As String,
             recipients As IDictionary(Of LetterRecipients, T),
             sendMailRequest As ISendMailRequest,
             ClientUniqueIdPrefix As String,
             JobDateTime As Date,
             LetterTemplateText As String) As C2MBatchResults

        Dim jobList As New List(Of C2MBatchApi.batchJob)
        Dim addressList As IList(Of C2MBatchApi.addressItem)
        ' Page numbers are 1-based and run continuously across all jobs in the one PDF.
        Dim pagesSoFar As Integer = 1
        Dim PageEnd As Integer = 0
        Dim Pagecount As Integer = 0
        Dim sendtime As Date = JobDateTime

        For Each kvp In recipients
            Dim recipient As LetterRecipients = kvp.Key

            Dim pfResult As T = kvp.Value
            If pfResult.IsSuccess Then
                Pagecount = pfResult.Value.PageCount
                ' Inclusive end page. For example, page counts 3 then 2 give the ranges 1–3 and
                ' 4–5.
                PageEnd = pagesSoFar + Pagecount - 1

                addressList = New List(Of C2MBatchApi.addressItem) From {
                    New C2MBatchApi.addressItem(
                        recipient.FirstName,
                        recipient.LastName,
                        "",
                        recipient.Street1,
                        recipient.Street2,
                        recipient.Street3,
                        recipient.City,
                        recipient.State,
                        recipient.ZIP,
                        "United States")
                }

                ' The unique ID is the prefix followed by the timestamp as yyyyMMddHHmmss. Because
                ' sendtime moves forward one second per included recipient, each job in the batch
                ' gets a distinct ID.
                Dim ClientUniqueID = String.Concat(ClientUniqueIdPrefix, sendtime.ToString("yyyyMMddHHmmss"))
                Dim recipientNameWithSpace As String = recipient.FullNameWithSpace
                Dim description As String = $"Project={ClientUniqueID};Document={LetterTemplateText};Recipient={recipientNameWithSpace}"
                ' The description string fills two separate arguments. The enclosure text is sent
                ' only when IncludeEnclosure is set; otherwise Nothing is passed.
                jobList.Add(New C2MBatchApi.batchJob(
                            pagesSoFar, PageEnd, description, ClientUniqueID, description,
                            sendMailRequest.DocumentClassText,
                            sendMailRequest.LayoutText,
                            sendMailRequest.ProductionTimeText,
                            sendMailRequest.EnvelopeText,
                            sendMailRequest.ColorText,
                            sendMailRequest.PaperTypeText,
                            sendMailRequest.PrintOptionText,
                            sendMailRequest.MailClassText,
                            sendMailRequest.IncludeEnclosure,
                            If(sendMailRequest.IncludeEnclosure, sendMailRequest.EnclosureText, Nothing),
                            False,
                            addressList
                        )
                    )

                ' Prepare for the next iteration
                pagesSoFar = pagesSoFar + Pagecount
                ' Keeps the next recipient's ClientUniqueID from colliding with this one.
                sendtime = sendtime.AddSeconds(1)
            End If
        Next

        ' If every recipient failed, jobList is empty and is still submitted as a batch.
        Return CreateAndSubmitBatch(sourceFilePath, jobList)
    End Function

    ''' <summary>
    ''' There is no Try here, unlike CreateAndSubmitBatch, so any exception propagates to the
    ''' caller. CInt throws if batchId is not numeric.
    ''' </summary>
    Public Function GetBatchStatus(batchId As String) As C2MBatchResults
        Dim result = New C2MBatchResults()
        Dim batchApi = New C2MBatchApi(_restUrl, _username, _password, _appSignature) With {.batchId = CInt(batchId)}
        Dim statusXML = batchApi.getbatchstatus()
        Dim hasErrors = batchApi.parseReturnxml(statusXML, "hasErrors")
        result.BatchID = batchId
        result.ResponseStatusXML = statusXML

        Dim IsBoolSuccess As Boolean
        ' A parseable hasErrors value gives BatchStatusSuccess, but IsSuccess becomes True only
        ' when that value is "false". An unparseable value gives BatchStatusFailed and leaves
        ' IsSuccess False.
        If Boolean.TryParse(hasErrors, IsBoolSuccess) Then
            result.CurrentBatchStep = C2MBatchApi.C2MBatchProcessingStep.BatchStatusSuccess
            If Not IsBoolSuccess Then
                result.IsSuccess = True
            End If
        Else
            result.CurrentBatchStep = C2MBatchApi.C2MBatchProcessingStep.BatchStatusFailed
        End If

        Return result
    End Function

    Private Function CreateAndSubmitBatch(PDF As String, jobList As List(Of C2MBatchApi.batchJob)) As C2MBatchResults
        ' Create and submit a Batch
        Dim result = New C2MBatchResults()
        ' Each call creates a fresh C2MBatchApi. The batch ID obtained by createBatchSimple is
        ' presumably kept inside that instance for the later calls.
        Dim batchApi = New C2MBatchApi(_restUrl, _username, _password, _appSignature)
        batchApi.pdf = PDF
        batchApi.jobList = jobList
        ' CurrentBatchStep is set before each call, so after an exception it names the step that
        ' threw, and the log message reports it.
        Try
            ' Create a new batch
            result.CurrentBatchStep = C2MBatchApi.C2MBatchProcessingStep.CreateBatch
            result.BatchID = batchApi.createBatchSimple()
            ' Create XML to pass to Click2Mail
            result.CurrentBatchStep = C2MBatchApi.C2MBatchProcessingStep.CreateXML
            result.RequestXML = batchApi.createXMLBatchPost()
            ' Upload and load values to the batch.  All fields in the XML (excluding the PDF) are uploaded, all jobs are created, all addresses validated, all custom messaging validated.
            result.CurrentBatchStep = C2MBatchApi.C2MBatchProcessingStep.XMLUpload
            batchApi.uploadBatchxml(result.RequestXML)

            result.CurrentBatchStep = C2MBatchApi.C2MBatchProcessingStep.PDFUpload
            batchApi.uploadBatchPDF()

            ' Commit the batch for processing
            result.CurrentBatchStep = C2MBatchApi.C2MBatchProcessingStep.SubmitBatch
            batchApi.submitbatch()

            ' The status check runs after submit, and its hasErrors value is interpreted the same
            ' way as in GetBatchStatus.
            Dim statusXML = batchApi.getbatchstatus()
            Dim hasErrors = batchApi.parseReturnxml(statusXML, "hasErrors")
            result.ResponseStatusXML = statusXML

            Dim IsBoolSuccess As Boolean
            If Boolean.TryParse(hasErrors, IsBoolSuccess) Then
                result.CurrentBatchStep = C2MBatchApi.C2MBatchProcessingStep.BatchStatusSuccess
                If Not IsBoolSuccess Then
                    result.IsSuccess = True
                End If
            Else
                result.CurrentBatchStep = C2MBatchApi.C2MBatchProcessingStep.BatchStatusFailed
            End If
        Catch ex As Exception
            ' Exceptions are never rethrown. The caller sees ErrorMessage set and IsSuccess left
            ' False.
            result.ErrorMessage = ex.Message
            If Not String.IsNullOrEmpty(result.ResponseStatusXML) Then
                _logger.LogError(ex, "C2M Batch threw an unexpected exception during step '{0}'. XML Response was: {1}", result.CurrentBatchStep, result.ResponseStatusXML)
            Else
                _logger.LogError(ex, "Exception occurred in C2M batch request during step '{0}'. No XML Response, most likely an internal issue.", result.CurrentBatchStep)
            End If
        End Try
        ' Whatever the outcome, the partly filled result object is returned.
        Return result
    End Function
End Class
