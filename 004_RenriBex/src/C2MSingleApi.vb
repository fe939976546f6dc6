' Sends a single letter through the Click2Mail REST API as a chain of calls: create document,
' create address list, create job, then submit the job. runComplete runs the whole chain in one
' call from a local file. runPartialPreSubmit stops after job creation, working from a blob-stored
' file, and returns the JobID. runPartialSubmit later submits that job, obtains its cost and
' writes the send-mail log. Each step returns a PFDataResponse whose Click2MailStatus decides
' whether the next step runs. The first failure sets a matching MailResponseStatus and error
' message and ends the chain.
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Xml.Serialization
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Alvinex.Core.BlobStorage
Imports Alvinex.Core.Models.SendMail

Public Class C2MSingleApi

    Private _restUrl As String = ""
    Private _username As String = ""
    Private _password As String = ""
    ''' <summary>
    ''' Used only by runPartialPreSubmit, to read the document from blob storage.
    ''' </summary>
    Private ReadOnly _blobService As IBlobService

    Public Sub New(blobService As IBlobService,
            restUrl As String,
            username As String,
            pw As String)
        _blobService = blobService
        _restUrl = restUrl
        _username = username
        _password = pw
        ' VB field initializers run before the constructor body. This assignment therefore
        ' overrides the String.Empty initializer, even though that field is declared further down.
        _authinfo = _username & ":" & _password
    End Sub

    ''' <summary>
    ''' Returns the configured base URL unchanged; every Click2Mail call in this class uses it.
    ''' </summary>
    Private Function getRestURL() As String
        Dim r = _restUrl
        Return r
    End Function

    Private _authinfo As String = String.Empty

    Public Function runComplete(
                                Recipient As LetterRecipients,
                                ClientUniqueID As String,
                                client As ClientInfo,
                                LetterTemplateText As String,
                                C2MProjectID As Integer,
                                sendMailRequest As ISendMailRequest,
                                sLocalFilePath As String,
                                deleteFileAfterUse As Boolean) As Mail.MailResponse

        Dim MailResponse As New Mail.MailResponse()
        ' Base64 of "username:password", encoded with Encoding.Default and passed to every
        ' Click2Mail call made in this method.
        Dim authinfo As String = Convert.ToBase64String(Encoding.Default.GetBytes(_authinfo))
        Dim RecipientName As String = Recipient.FullNameWithSpace
        ' Labels both the document and the address list. The format is the same
        ' Project=…;Document=…;Recipient=… used by the batch runner.
        Dim description As String = "Project=" & ClientUniqueID & ";Document=" & LetterTemplateText & ";Recipient=" & RecipientName

        'create document
        Dim document As New C2MDocument.document
        ' deleteFileAfterUse is handed straight through to CreateDocument along with the local
        ' file path.
        Dim documentPFD As PFDataResponse = document.CreateDocument(getRestURL(), authinfo, description,
                                                                   sendMailRequest.DocumentClassText, "pdf", sLocalFilePath, deleteFileAfterUse)
        If documentPFD.Click2MailStatus = 0 Then
            'create address list
            Dim AddList As New C2MAddressList.addressList
            Dim addresslistPFD As PFDataResponse = AddList.CreateAddressList(getRestURL(), authinfo, description,
                                                                            Recipient.FirstName, Recipient.LastName, Recipient.Street1, Recipient.Street2, Recipient.Street3,
                                                                            Recipient.City, Recipient.State, Recipient.ZIP)
            ' The address-list step counts as successful only at status 3. Document, job and
            ' submit calls count as successful at status 0.
            If addresslistPFD.Click2MailStatus = 3 Then
                Dim serializer As New XMLHelper
                ' The list ID is stored at once, so it remains on the response even if job
                ' creation or submission fails later.
                Dim returnedaddressList As C2MAddressList.addressList = serializer.Deserialize(Of C2MAddressList.addressList)(addresslistPFD.ReturnDataAsXML)
                MailResponse.AddressListID = returnedaddressList.id

                'create Job
                Dim CreateJob As New C2MJob.job
                ' Links the document and address list by the Click2Mail IDs from the two previous
                ' responses. The client's address is passed as the return address, with a missing
                ' Street2 sent as an empty string.
                Dim createJobPFD As PFDataResponse = CreateJob.CreateJob(getRestURL(), authinfo,
                                                                                sendMailRequest.DocumentClassText,
                                                                                sendMailRequest.LayoutText,
                                                                                sendMailRequest.ProductionTimeText,
                                                                                sendMailRequest.EnvelopeText,
                                                                                sendMailRequest.ColorText,
                                                                                sendMailRequest.PaperTypeText,
                                                                                sendMailRequest.PrintOptionText,
                                                                                sendMailRequest.MailClassText,
                                                                                documentPFD.Click2MailID, addresslistPFD.Click2MailID, C2MProjectID,
                                                                                client.CompanyName, String.Empty, client.Street1, If(String.IsNullOrEmpty(client.Street2), String.Empty, client.Street2),
                                                                                client.City, client.StateCode, client.PostalCode, client.ClientID,
                                                                                sendMailRequest.EnclosureText)

                If createJobPFD.Click2MailStatus = 0 Then
                    'start Job
                    Dim StartJob As New C2MJob.job
                    ' Submits the new job under the request's payment type.
                    Dim submitJobPFD As PFDataResponse = StartJob.SubmitJob(getRestURL(), authinfo, createJobPFD.Click2MailID, sendMailRequest.PaymentTypeName)
                    If submitJobPFD.Click2MailStatus = 0 Then
                        MailResponse.Status = Mail.MailResponse.MailResponseStatus.Success
                        MailResponse.ErrorMessage = submitJobPFD.ErrorMessage
                        ' Cost and JobID come only from a successful submit. On every failure path
                        ' they remain unset.
                        Dim returnedjob As C2MJob.job = serializer.Deserialize(Of C2MJob.job)(submitJobPFD.ReturnDataAsXML)
                        MailResponse.ProviderCost = returnedjob.cost
                        MailResponse.JobID = returnedjob.id
                    Else
                        ' A bad-address failure is recognised only when all of these hold: status
                        ' 9, HTTP 500, and an error message containing the unmailable-addresses
                        ' phrase. The null check keeps Contains from running on a missing message.
                        ' Any other submit failure becomes SubmitJobFailed.
                        If submitJobPFD.Click2MailStatus = 9 AndAlso submitJobPFD.HttpStatus = HttpStatusCode.InternalServerError AndAlso Not String.IsNullOrEmpty(submitJobPFD.ErrorMessage) AndAlso submitJobPFD.ErrorMessage.Contains("Your list contains unmailable addresses") Then
                            MailResponse.Status = Mail.MailResponse.MailResponseStatus.SubmitJobFailedBadAddress
                            MailResponse.ErrorMessage = submitJobPFD.ErrorMessage
                        Else
                            MailResponse.Status = Mail.MailResponse.MailResponseStatus.SubmitJobFailed
                            MailResponse.ErrorMessage = submitJobPFD.ErrorMessage
                        End If
                    End If
                Else
                    MailResponse.Status = Mail.MailResponse.MailResponseStatus.CreateJobFailed
                    MailResponse.ErrorMessage = createJobPFD.ErrorMessage
                End If
            Else
                MailResponse.Status = Mail.MailResponse.MailResponseStatus.CreateAddressListFailed
                MailResponse.ErrorMessage = addresslistPFD.ErrorMessage
            End If
        Else
            MailResponse.Status = Mail.MailResponse.MailResponseStatus.CreateDocumentFailed
            MailResponse.ErrorMessage = documentPFD.ErrorMessage
        End If
        Return MailResponse
    End Function

    ''' <summary>
    ''' Second half of the split flow. It expects the MailResponse produced by runPartialPreSubmit,
    ''' whose JobID identifies the job to submit. The result is a new MailResponse: identifiers and
    ''' status are copied from the earlier one, then Status is overwritten by the submit outcome.
    ''' </summary>
    Public Function runPartialSubmit(sendMailID As Guid,
                                     recipientId As Guid,
                                     retryAttempt As Integer,
                                     connectionString As String,
                                     sendMailRequest As ISendMailRequest,
                                     mailResponse As Mail.MailResponse) As Mail.MailResponse
        Dim FinalMailResponse As New Mail.MailResponse
        Dim serializer As New XMLHelper
        Dim authinfo As String = Convert.ToBase64String(Encoding.Default.GetBytes(_authinfo))

        Dim submitJobPFD As PFDataResponse
        Select Case 0
            Case 1
                submitJobPFD = New PFDataResponse With {
                        .HttpStatus = HttpStatusCode.BadGateway,
                        .ErrorMessage = "HTTP Status: BAD GATEWAY\r\nStatus: 502\r\nDescription: Bad Gateway",
                        .Click2MailStatus = -2
                    }
            Case 2
                'force mailstatus timeout in submitjob but actually have response code accepted, continue with additional server call to check if job is submitted
                Dim StartJob As New C2MJob.job
                StartJob.SubmitJob(getRestURL(), authinfo, mailResponse.JobID, sendMailRequest.PaymentTypeName)
                submitJobPFD = New PFDataResponse With {
                        .HttpStatus = HttpStatusCode.BadGateway,
                        .ErrorMessage = "HTTP Status: BAD GATEWAY\r\nStatus: 502\r\nDescription: Bad Gateway",
                        .Click2MailStatus = -2
                    }
            Case Else
                Dim StartJob As New C2MJob.job
                ' Submits the job created earlier under the request's payment type.
                submitJobPFD = StartJob.SubmitJob(getRestURL(), authinfo, mailResponse.JobID, sendMailRequest.PaymentTypeName)
        End Select

        ' Carries the IDs forward, so the caller keeps them whatever the submit outcome.
        FinalMailResponse.AddressListID = mailResponse.AddressListID
        FinalMailResponse.JobID = mailResponse.JobID
        FinalMailResponse.Status = mailResponse.Status

        ' Status 1 together with HTTP 202 means the submission was accepted but is still in
        ' process, and it is reported as Success. Both conditions are evaluated, because And does
        ' not short-circuit.
        If submitJobPFD.Click2MailStatus = 1 And submitJobPFD.HttpStatus = HttpStatusCode.Accepted Then
            'submit in process, get submitted job later
            FinalMailResponse.Status = Mail.MailResponse.MailResponseStatus.Success
            FinalMailResponse.ErrorMessage = submitJobPFD.ErrorMessage

            'get mail cost 
            Dim Job As New C2MJob.job
            ' The cost is fetched separately here rather than read from the submit response. If
            ' this lookup fails, Status becomes GetJobCostFailed even though the job was accepted.
            Dim getJobPFD As PFDataResponse = Job.GetJobCost(getRestURL(), authinfo, FinalMailResponse.JobID, sendMailRequest.PaymentTypeName, False)
            If getJobPFD.Click2MailStatus = 0 Then
                Dim returnedjob As C2MJob.job = serializer.Deserialize(Of C2MJob.job)(getJobPFD.ReturnDataAsXML)
                FinalMailResponse.ProviderCost = returnedjob.cost
            Else
                FinalMailResponse.Status = Mail.MailResponse.MailResponseStatus.GetJobCostFailed
                FinalMailResponse.ErrorMessage = getJobPFD.ErrorMessage
            End If

            ' Logged as successful regardless of the cost lookup. This call has no retry or Try,
            ' so an exception here reaches the caller.
            SendMail.EndSendMailC2MLog(sendMailID, recipientId, retryAttempt, True, connectionString, submitJobPFD.ReturnDataAsXML, FinalMailResponse.JobID, Nothing)

        ElseIf submitJobPFD.Click2MailStatus = 0 Then
            'submit complete
            FinalMailResponse.Status = Mail.MailResponse.MailResponseStatus.Success
            FinalMailResponse.ErrorMessage = submitJobPFD.ErrorMessage

            ' A completed submit carries the job XML directly, so the cost is read from it without
            ' a second call.
            Dim returnedjob As C2MJob.job = serializer.Deserialize(Of C2MJob.job)(submitJobPFD.ReturnDataAsXML)
            FinalMailResponse.ProviderCost = returnedjob.cost

            'prevent request from ending without logging the sendmail
            Dim LogSuccess As Boolean = False
            ' Up to four logging attempts, with a 5-second sleep after each failure, including the
            ' last one. For example, if attempt 1 throws and attempt 2 succeeds, the loop exits
            ' after about 5 seconds. If all four attempt fail, the thread is blocked for about 20
            ' seconds and the method still returns Success.
            For i As Integer = 1 To 4 Step 1
                Try
                    SendMail.EndSendMailC2MLog(sendMailID, recipientId, retryAttempt, True, connectionString, submitJobPFD.ReturnDataAsXML, FinalMailResponse.JobID, Nothing)
                    LogSuccess = True
                Catch ex As Exception
                    Thread.Sleep(5000)
                End Try
                If LogSuccess Then
                    Exit For
                End If
            Next

        ElseIf submitJobPFD.Click2MailStatus = 9 AndAlso submitJobPFD.HttpStatus = HttpStatusCode.InternalServerError AndAlso Not String.IsNullOrEmpty(submitJobPFD.ErrorMessage) AndAlso submitJobPFD.ErrorMessage.Contains("Your list contains unmailable addresses") Then
            ' The bad-address test matches the one in runComplete. In this case no send-mail log
            ' entry is written.
            FinalMailResponse.Status = Mail.MailResponse.MailResponseStatus.SubmitJobFailedBadAddress
            FinalMailResponse.ErrorMessage = submitJobPFD.ErrorMessage
            'no sendmail log
        Else
            'submit failure
            FinalMailResponse.Status = Mail.MailResponse.MailResponseStatus.SubmitJobFailed
            FinalMailResponse.ErrorMessage = submitJobPFD.ErrorMessage
            ' A failure is logged with the success flag False and no job ID.
            SendMail.EndSendMailC2MLog(sendMailID, recipientId, retryAttempt, False, connectionString, submitJobPFD.ReturnDataAsXML, Nothing, Nothing)
        End If

        Return FinalMailResponse
    End Function

    ''' <summary>
    ''' The method is asynchronous only for the document upload from blob storage. The address-list
    ''' and job calls that follow run synchronously.
    ''' </summary>
    Public Async Function runPartialPreSubmit(
                                     Recipient As LetterRecipients,
                                     ClientUniqueID As String,
                                     client As ClientInfo,
                                     LetterTemplateText As String,
                                     C2MProjectID As Integer,
                                     sendMailRequest As ISendMailRequest,
                                     azureFileDefinition As AzureFileDefinition) As Task(Of Mail.MailResponse)

        Dim MailResponse As New Mail.MailResponse()
        Dim authinfo As String = Convert.ToBase64String(Encoding.Default.GetBytes(_authinfo))
        Dim RecipientName As String = Recipient.FullNameWithSpace
        Dim description As String = "Project=" & ClientUniqueID & ";Document=" & LetterTemplateText & ";Recipient=" & RecipientName

        'create document
        Dim document As New C2MDocument.document
        ' The document content comes through _blobService using azureFileDefinition instead of a
        ' local path.
        Dim documentPFD As PFDataResponse = Await document.CreateDocumentAsync(
                                                        _blobService,
                                                        getRestURL(),
                                                        authinfo,
                                                        description,
                                                        sendMailRequest.DocumentClassText,
                                                        "pdf",
                                                        azureFileDefinition
                                                    )

        If documentPFD.Click2MailStatus = 0 Then
            'create address list
            Dim AddList As New C2MAddressList.addressList
            Dim addresslistPFD As PFDataResponse = AddList.CreateAddressList(getRestURL(), authinfo, description,
                                                                            Recipient.FirstName, Recipient.LastName, Recipient.Street1, Recipient.Street2, Recipient.Street3,
                                                                            Recipient.City, Recipient.State, Recipient.ZIP)
            If addresslistPFD.Click2MailStatus = 3 Then
                Dim serializer As New XMLHelper
                Dim returnedaddressList As C2MAddressList.addressList = serializer.Deserialize(Of C2MAddressList.addressList)(addresslistPFD.ReturnDataAsXML)
                MailResponse.AddressListID = returnedaddressList.id

                'create Job
                Dim CreateJob As New C2MJob.job
                Dim createJobPFD As PFDataResponse = CreateJob.CreateJob(getRestURL(),
                                                                        authinfo,
                                                                        sendMailRequest.DocumentClassText,
                                                                        sendMailRequest.LayoutText,
                                                                        sendMailRequest.ProductionTimeText,
                                                                        sendMailRequest.EnvelopeText,
                                                                        sendMailRequest.ColorText,
                                                                        sendMailRequest.PaperTypeText,
                                                                        sendMailRequest.PrintOptionText,
                                                                        sendMailRequest.MailClassText,
                                                                        documentPFD.Click2MailID, addresslistPFD.Click2MailID, C2MProjectID,
                                                                        client.CompanyName, String.Empty, client.Street1, If(String.IsNullOrEmpty(client.Street2), String.Empty, client.Street2),
                                                                        client.City, client.StateCode, client.PostalCode, client.ClientID,
                                                                        sendMailRequest.EnclosureText)

                If createJobPFD.Click2MailStatus = 0 Then
                    ' The job is created but not submitted. The caller must later pass this
                    ' response to runPartialSubmit, which reads JobID from it.
                    MailResponse.JobID = createJobPFD.Click2MailID
                    MailResponse.Status = Mail.MailResponse.MailResponseStatus.CreateJobSuccess
                Else
                    MailResponse.Status = Mail.MailResponse.MailResponseStatus.CreateJobFailed
                    MailResponse.ErrorMessage = createJobPFD.ErrorMessage
                End If
            Else
                MailResponse.Status = Mail.MailResponse.MailResponseStatus.CreateAddressListFailed
                MailResponse.ErrorMessage = addresslistPFD.ErrorMessage
            End If
        Else
            ' A page-size rejection is recognised only at status 2 with a message containing the
            ' dimensions phrase, and it gets its own status. Other document failures become
            ' CreateDocumentFailed.
            If documentPFD.Click2MailStatus = 2 AndAlso Not String.IsNullOrEmpty(documentPFD.ErrorMessage) AndAlso documentPFD.ErrorMessage.Contains("Document Dimensions outside of range") Then
                MailResponse.Status = Mail.MailResponse.MailResponseStatus.CreateDocumentFailedBadDimensions
                MailResponse.ErrorMessage = documentPFD.ErrorMessage
            Else
                MailResponse.Status = Mail.MailResponse.MailResponseStatus.CreateDocumentFailed
                MailResponse.ErrorMessage = documentPFD.ErrorMessage
            End If
        End If
        ' AddressListID is set once the address list exists; JobID is set only when the job was
        ' created.
        Return MailResponse
    End Function
End Class
