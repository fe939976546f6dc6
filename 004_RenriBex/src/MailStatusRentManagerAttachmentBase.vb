' Attaches each recipient's prepared letter file as a history note and turns the outcomes into
' SendMailResult entries. The public Process keeps recipients whose preparation succeeded and that
' have an AttachNotesResult, and tags each one with a fresh Guid. ProcessAttachments then builds
' one HistoryAttachment per eligible recipient, with MetaTag "<guid>_letter", and hands it to the
' abstract Process overload. The returned results are gathered in HistoryAttachmentsResults, and
' ProcessResults matches them back to recipients through that Guid. ProcessResults only reads what
' ProcessAttachments has already collected, so the two calls must run in that order.
Imports Alvinex.Core.BlobStorage
Public MustInherit Class MailStatusRentManagerAttachmentBase(Of T As IMailStatusResult)
    Implements IMailStatusAttachmentProcessor(Of T)
    ''' <summary>
    ''' Each processor instance owns its own factory. Any gateways cached by that factory are
    ''' therefore shared only by callers that go through this instance's GatewayFactory.
    ''' </summary>
    Private ReadOnly _gatewayFactory As Object = New MailStatusRentManagerAttachmentGatewayFactory
    ''' <summary>
    ''' Results are added on every Process call and are not cleared in this class. ProcessResults
    ''' searches the whole list, so entries from earlier calls on the same instance stay visible to
    ''' it.
    ''' </summary>
    Private ReadOnly _historyAttachmentsResults As New List(Of HistoryAttachmentResult)
    Private _BlobService As IBlobService
    Private _RentManagerRestURL As String
    Private _RentManagerApiToken As String

    Sub New(blobService As IBlobService, rentManagerRestURL As String, rentManagerApiToken As String)
        MyBase.New()
        _BlobService = blobService
        _RentManagerRestURL = rentManagerRestURL
        _RentManagerApiToken = rentManagerApiToken
    End Sub

    ''' <summary>
    ''' ProcessAttachments compares this value with each recipient's Source. Recipients from any
    ''' other source get no request, so ProcessResults reports them as failures.
    ''' </summary>
    Protected MustOverride ReadOnly Property Source As SendMail.SendMailSource

    ''' <summary>
    ''' Receives the built requests, either one at a time or all in a single list. Returning Nothing
    ''' adds no results, and ProcessResults then falls back to each recipient's AttachNotesResult
    ''' message.
    ''' </summary>
    Protected MustOverride Function Process(historyAttachments As IList(Of HistoryAttachment)
                                                ) As Task(Of IList(Of HistoryAttachmentResult))

    Protected ReadOnly Property BlobService As IBlobService
        Get
            Return _BlobService
        End Get
    End Property

    ''' <summary>
    ''' Any ExternalRecipientID that does not parse as an Integer gives 0. For example, "1234" gives
    ''' 1234, while "abc" or an empty string gives 0.
    ''' </summary>
    Protected Overridable Function GetParentId(recipientResult As T) As Integer
        Dim parentId As Integer = 0
        If Not Integer.TryParse(recipientResult.ExternalRecipientID, parentId) Then
            parentId = 0
        End If
        Return parentId
    End Function

    ''' <summary>
    ''' When False, all requests go to Process in one batch after the loop. When True, Process is
    ''' awaited once per recipient inside the loop.
    ''' </summary>
    Protected Overridable ReadOnly Property IsSourceSingleAttachment As Boolean
        Get
            Return False
        End Get
    End Property

    Protected ReadOnly Property GatewayFactory As MailStatusRentManagerAttachmentGatewayFactory
        Get
            Return CType(_gatewayFactory, MailStatusRentManagerAttachmentGatewayFactory)
        End Get
    End Property

    Public ReadOnly Property HistoryAttachmentsResults As List(Of HistoryAttachmentResult)
        Get
            Return _historyAttachmentsResults
        End Get
    End Property

    Public ReadOnly Property RentManagerRestURL As String
        Get
            Return _RentManagerRestURL
        End Get
    End Property

    Public ReadOnly Property RentManagerApiToken As String
        Get
            Return _RentManagerApiToken
        End Get
    End Property

    ''' <summary>
    ''' Appends exactly one result per map entry, in one of three cases. With no matching attachment
    ''' result, it reports failure with AttachNotesResult.Message. With a nonzero ReturnCode, it
    ''' reports failure with the gateway's ErrorMessage. With ReturnCode 0, it reports success only
    ''' when the first returned attachment has a file path.
    ''' </summary>
    Protected Sub ProcessResults(resultMetaTagMap As IDictionary(Of Guid, T),
                                 ByRef results As List(Of SendMailResult(Of T)),
                                 apiResultFailureValue As String,
                                 apiResultSuccessValue As String,
                                 attachmentName As String)
        Dim historyRequestMetaTag As Guid = Guid.Empty
        Dim recipientResult As T
        Dim itemMessage As String = Nothing
        Dim conclusionMessage As String = String.Empty
        Dim historyNoteAddAttempted As Boolean = False
        Dim AttachmentSucess As Boolean = False
        Dim historyNoteAddAPIResponse As String = Nothing
        For Each resultKVP In resultMetaTagMap
            historyNoteAddAttempted = False
            AttachmentSucess = False
            historyNoteAddAPIResponse = apiResultFailureValue
            ' Each recipient starts in the failure state. The state is cleared only when a file
            ' path is found in the response.
            conclusionMessage = "Attachment failed; Note attachment file information is missing from response."
            Dim currentItem = resultKVP
            recipientResult = currentItem.Value
            ' A MetaTag such as "<36-char guid>_letter" is 43 characters long. Length - 7 strips
            ' the 7-character "_letter" suffix, leaving the 36-character Guid to compare with the
            ' map key. A tag that ends in "_letter" but has no Guid prefix makes Guid.Parse throw.
            Dim historyAttachmentResult = Me.HistoryAttachmentsResults _
            .FirstOrDefault(Function(x) x.Request.MetaTag.EndsWith("_letter") AndAlso Guid.Parse(x.Request.MetaTag.Substring(0, x.Request.MetaTag.Length - 7)) = currentItem.Key)
            If historyAttachmentResult IsNot Nothing Then
                historyNoteAddAttempted = True
                If historyAttachmentResult.PFDataResponse.ReturnCode = 0 Then
                    If historyNoteAddAttempted Then
                        itemMessage = $"Attach {attachmentName} history/note for {recipientResult.JobStatus.RecipientName}"

                        ' The null-conditional chain yields Nothing when the attachment list, its
                        ' first item, or the file is absent. In that case AttachmentSucess stays
                        ' False.
                        Dim AttachmentFileName =
                            historyAttachmentResult.Response.HistoryAttachments?.FirstOrDefault()?.File?.Path

                        If Not String.IsNullOrEmpty(AttachmentFileName) Then
                            AttachmentSucess = True
                        End If
                    End If

                    If AttachmentSucess Then
                        historyNoteAddAPIResponse = apiResultSuccessValue
                        conclusionMessage = String.Empty
                    End If

                    results.Add(
                        New SendMailResult(Of T)() With {
                                    .ApiResponse = historyNoteAddAPIResponse,
                                    .IsSuccess = AttachmentSucess,
                                    .ItemMessage = itemMessage,
                                    .ConclusionMessage = conclusionMessage,
                                    .Recipient = recipientResult
                                    }
                    )
                Else
                    ' The gateway reported a nonzero ReturnCode. Its error text is put in the
                    ' conclusion message.
                    results.Add(
                        New SendMailResult(Of T)() With {
                            .ApiResponse = apiResultFailureValue,
                            .IsSuccess = False,
                            .ItemMessage = $"Attach {attachmentName} history/note for {recipientResult.JobStatus.RecipientName}",
                            .ConclusionMessage = $"(Add {attachmentName} history/note) {historyAttachmentResult.PFDataResponse.ErrorMessage}",
                            .Recipient = recipientResult
                         }
                        )
                End If
            Else
                ' No result carries this recipient's Guid. This happens when ProcessAttachments
                ' skipped the recipient (failed AttachNotesResult or a different Source), or when
                ' Process returned Nothing.
                results.Add(
                    New SendMailResult(Of T)() With {
                        .ApiResponse = apiResultFailureValue,
                        .IsSuccess = False,
                        .ItemMessage = $"Attach {attachmentName} history/note for {recipientResult.JobStatus.RecipientName}",
                        .ConclusionMessage = recipientResult.AttachNotesResult.Message,
                        .Recipient = recipientResult
                    }
                )
            End If
        Next

    End Sub
    ''' <summary>
    ''' The keys of returnReceiptResults are discarded. New Guids are the only link between a
    ''' request and its result. ProcessAttachments is awaited before ProcessResults so that
    ''' HistoryAttachmentsResults is filled first.
    ''' </summary>
    Public Async Function Process(returnReceiptResults As IDictionary(Of Integer, T), results As List(Of SendMailResult(Of T)), transactionId As Guid, apiResultFailureValue As String, apiResultSuccessValue As String, attachmentName As String) As Task Implements IMailStatusAttachmentProcessor(Of T).Process
        ' Entries whose preparation failed, or that have no AttachNotesResult, are left out here.
        ' They therefore add nothing at all to results.
        Dim resultMetaTagMap = returnReceiptResults.Where(Function(x) x.Value.PreparationResult.IsSuccess AndAlso
                (x.Value.AttachNotesResult IsNot Nothing)) _
            .Select(Function(x) New With {.UID = Guid.NewGuid, .RecipientMergeResult = x.Value}) _
            .ToDictionary(Of Guid, T)(Function(x) x.UID, Function(y) y.RecipientMergeResult)
        Await Me.ProcessAttachments(resultMetaTagMap, transactionId, attachmentName)
        Me.ProcessResults(resultMetaTagMap, results, apiResultFailureValue, apiResultSuccessValue, attachmentName)
    End Function

    Private Async Function ProcessAttachments(resultMetaTagMap As IDictionary(Of Guid, T), transactionId As Guid, attachmentName As String) As Task
        Dim historyNoteAddRequests As List(Of HistoryAttachment) = New List(Of HistoryAttachment)
        Dim recipientResult As T
        Dim parentId As Integer = 0
        Dim attachmentRequestCounter As Integer = 0
        For Each resultKVP In resultMetaTagMap
            parentId = GetParentId(resultKVP.Value)
            recipientResult = resultKVP.Value
            If recipientResult.AttachNotesResult Is Nothing Then Continue For
            If Not recipientResult.AttachNotesResult.IsSuccess Then Continue For
            ' Source comparison yields a nullable Boolean. GetValueOrDefault treats Nothing as a
            ' mismatch, so the recipient is skipped.
            If Not (recipientResult.Source = Me.Source).GetValueOrDefault() Then Continue For
            ' The counter rises only for recipients that pass the checks. For example, the third
            ' accepted recipient gets the file MetaTag "<transactionId>_<DocumentName>_letter_3".
            attachmentRequestCounter += 1
            ' The note text is "<attachmentName> - <DocumentName>". The file is referenced by the
            ' "working" name and the prepared result's LocalPath.
            Dim attachHistoryAttachment = New HistoryAttachment() With
                {
                        .HistoryCategoryID = recipientResult.MailingHistoryCategoryID,
                        .MetaTag = resultKVP.Key.ToString & "_letter",
                        .CreateDate = System.DateTime.Now.Date,
                        .Note = attachmentName & " - " & recipientResult.JobStatus.DocumentName,
                        .ParentID = parentId,
                        .HistoryAttachments = New List(Of HistoryAttachmentDetail) From {
                            New HistoryAttachmentDetail() With {
                                    .File = New HistoryAttachmentFile() With {
                                        .AzureFile = New AzureFileDefinition("working",
                                                recipientResult.PreparationResult.Value.LocalPath, Nothing, Nothing),
                                       .MetaTag = $"{transactionId}_{recipientResult.JobStatus.DocumentName}_letter_{attachmentRequestCounter}"
                                }
                            }
                        }
                    }
            If IsSourceSingleAttachment Then
                ' Each single request is awaited before the next recipient is examined, so
                ' requests run one after another.
                Await ProcessAndCollectResults(New List(Of HistoryAttachment) From {attachHistoryAttachment})
            Else
                historyNoteAddRequests.Add(attachHistoryAttachment)
            End If
        Next
        If Not IsSourceSingleAttachment Then
            ' Runs even when no recipient qualified, in which case Process receives an empty list.
            Await ProcessAndCollectResults(historyNoteAddRequests)
        End If
    End Function

    Private Async Function ProcessAndCollectResults(historyAttachments As IList(Of HistoryAttachment)) As Task
        Dim historyNoteAddResults As IList(Of HistoryAttachmentResult) = Await Me.Process(historyAttachments)
        ' A Nothing result is tolerated and adds nothing.
        If historyNoteAddResults IsNot Nothing Then
            Me.HistoryAttachmentsResults.AddRange(historyNoteAddResults)
        End If
    End Function

End Class
