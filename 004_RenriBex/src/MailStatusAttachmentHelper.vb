' Attaches each successfully prepared mail letter as a history note on its tenant or prospect
' record, and reports one result per recipient. Process first binds each job ID to its external
' recipient and its source through C2MJobHelper. That step marks which results may be attached and
' records a reason on those that may not. It then groups the attachable results by source, builds
' one HistoryAttachment batch per source and sends it through Tenants or Prospects. Each response
' is matched back to its recipient by a GUID embedded in the request MetaTag, and any exception
' ends processing with one general failure entry.
Imports Alvinex.Core.BlobStorage
Imports Microsoft.Extensions.Logging
Imports Microsoft.Extensions.Logging.Abstractions

''' <summary>
''' Process reads and sets the PreparationResult, AttachNotesResult, Source and ExternalRecipientID
''' members of each T through the IMailStatusResult constraint.
''' </summary>
Public Class MailStatusAttachmentHelper(Of T As IMailStatusResult)

	Private ReadOnly BlobService As IBlobService
	''' <summary>
	''' TransactionID tags the error log entry and prefixes the MetaTag of each attached file.
	''' </summary>
	Private ReadOnly TransactionID As Guid
	Private ReadOnly ConnectionString As String
	Private ReadOnly RentManagerRestURL As String
	Private ReadOnly RentManagerApiToken As String
	''' <summary>
	''' ApiResultFailureValue and ApiResultSuccessValue go unchanged into SendMailResult.ApiResponse
	''' to mark the outcome of each entry.
	''' </summary>
	Private ReadOnly ApiResultFailureValue As String
	Private ReadOnly ApiResultSuccessValue As String
	Private ReadOnly AttachmentName As String
	Private ReadOnly Logger As ILogger

	Sub New(BlobService As IBlobService, TransactionID As Guid, ConnectionString As String, RentManagerRestURL As String, RentManagerApiToken As String, ApiResultFailureValue As String, ApiResultSuccessValue As String, AttachmentName As String, Optional Logger As ILogger = Nothing)
		Me.BlobService = BlobService
		Me.TransactionID = TransactionID
		Me.ConnectionString = ConnectionString
		Me.RentManagerRestURL = RentManagerRestURL
		Me.RentManagerApiToken = RentManagerApiToken
		Me.ApiResultFailureValue = ApiResultFailureValue
		Me.ApiResultSuccessValue = ApiResultSuccessValue
		Me.AttachmentName = AttachmentName
		' Falling back to NullLogger lets the Catch block log without checking for Nothing.
		Me.Logger = If(Logger, NullLogger.Instance)
	End Sub

	''' <summary>
	''' Attach the sendmail letter to prospect and tenant history/note
	''' </summary>
	Public Async Function Process(returnReceiptResults As IDictionary(Of Integer, T)) As Task(Of List(Of SendMailResult(Of T)))

		'total result
		Dim AttachHistoryResults As New List(Of SendMailResult(Of T))

		' Everything runs inside one Try, so an exception from the lookup, the API calls or GUID
		' parsing stops the remaining work; the Catch then appends one general failure to the
		' results already added.
		Try

			'bind response
			Dim c2mJobHelper As New C2MJobHelper
			' Only jobs whose preparation succeeded are looked up, and no other entries ever
			' appear in the output.
			Dim MOJobResultData As DataTable = c2mJobHelper.GetRecipientsForJobs(ConnectionString, returnReceiptResults.Where(Function(x) x.Value.PreparationResult.IsSuccess).Select(Function(x) x.Key).ToList)

			' A Nothing table skips binding entirely, so every prepared result then gets the "not
			' bound" message below.
			If MOJobResultData IsNot Nothing Then

				Dim jobid As Integer
				Dim sendmailsource As SendMail.SendMailSource
				For Each row As DataRow In MOJobResultData.AsEnumerable
					jobid = row.Field(Of Integer)("C2MJobID")
					' Rows for job IDs that are not in the dictionary are ignored.
					If returnReceiptResults.ContainsKey(jobid) Then

						returnReceiptResults(jobid).ExternalRecipientID = row.Field(Of String)("ExternalRecipientID")

						'sendmail source key
						If [Enum].TryParse(Of SendMail.SendMailSource)(row.Field(Of String)("SourceKey"), sendmailsource) Then

							' Address Wizard and Custom sources are refused with a message and
							' left with no Source, so they drop out of the source grouping below.
							If sendmailsource = SendMail.SendMailSource.AddressWizard Then

								returnReceiptResults(jobid).AttachNotesResult.Message = $"Cannot attach {AttachmentName} to notes because the source is the Address Wizard."

							ElseIf sendmailsource = SendMail.SendMailSource.Custom Then

								returnReceiptResults(jobid).AttachNotesResult.Message = $"Cannot attach {AttachmentName} to notes because the source is the Address Import."

							Else

								' This is the only place where Source is set and AttachNotesResult
								' is marked successful, and the batching below selects on both.
								returnReceiptResults(jobid).Source = sendmailsource
								returnReceiptResults(jobid).AttachNotesResult.IsSuccess = True

							End If

						Else

							returnReceiptResults(jobid).AttachNotesResult.Message = $"Cannot attach {AttachmentName} to notes because the source origin of the recipient could not be bound."

						End If


					End If
				Next

			End If

			'attach letter to notes error not having list of info results
			For Each jobdata In returnReceiptResults.Where(Function(x) x.Value.PreparationResult.IsSuccess AndAlso Not x.Value.AttachNotesResult.IsSuccess AndAlso x.Value.AttachNotesResult.Message Is Nothing)
				' A prepared result that still has neither success nor a message had no matching
				' recipient row, so it gets the unbound explanation.
				jobdata.Value.AttachNotesResult.Message = $"Cannot attach {AttachmentName} to notes, the Job ID {jobdata.Value.JobStatus.ID} is not bound to a recorded recipient in MailFuze."
			Next


			' This is the distinct list of sources that have at least one attachable result, and
			' each source becomes one API batch.
			Dim AttachNotesErrors = returnReceiptResults.Where(Function(x) x.Value.PreparationResult.IsSuccess AndAlso x.Value.AttachNotesResult IsNot Nothing AndAlso x.Value.AttachNotesResult.IsSuccess AndAlso x.Value.Source.HasValue).Select(Function(x) x.Value.Source.Value).Distinct
			' With no attachable source, every prepared result is reported as failed using the
			' message recorded above, and processing returns early.
			If AttachNotesErrors.Count = 0 Then

				Dim failprospects = returnReceiptResults.Where(Function(x) x.Value.PreparationResult.IsSuccess AndAlso x.Value.AttachNotesResult IsNot Nothing)
				For Each errorresult In failprospects

					AttachHistoryResults.Add(New SendMailResult(Of T) With {
						.ApiResponse = ApiResultFailureValue,
						.IsSuccess = False,
						.ItemMessage = $"Attach {AttachmentName} history/note for {errorresult.Value.JobStatus.RecipientName}",
						.ConclusionMessage = errorresult.Value.AttachNotesResult.Message,
						.Recipient = errorresult.Value
					})

				Next

				Return AttachHistoryResults

			End If

			'attach the records
			Dim letterResult As IList(Of HistoryAttachmentResult) = Nothing
			Dim TenantModifier As New Tenants
			Dim ProspectModifier As New Prospects
			For Each sendmailsource In AttachNotesErrors

				Dim CreateFileTasks As New List(Of HistoryAttachment)

				' Numbers letters from 1 within this source batch so that file MetaTags stay
				' distinct when recipients share a document name, e.g.
				' "{TransactionID}_Notice_letter_1" and "{TransactionID}_Notice_letter_2".
				Dim LetterENumerationCount = 0

				' Each prepared result gets a fresh GUID key, rebuilt for every source; the GUID
				' goes into the request MetaTag as "{guid}_letter" so the response can be matched
				' back to its recipient.
				Dim AttachRecipients = returnReceiptResults.Where(Function(x) x.Value.PreparationResult.IsSuccess AndAlso x.Value.AttachNotesResult IsNot Nothing).Select(Function(x) New With {.UID = Guid.NewGuid(), .RecipientMergeResult = x.Value}).ToDictionary(Function(x) x.UID, Function(y) y.RecipientMergeResult)

				'loop sendmail data and create file task data
				For Each recipientdata In AttachRecipients

					Dim externalid As Integer

					' A recipient is included only when its ExternalRecipientID parses as an
					' integer (which becomes ParentID), its binding succeeded and its Source
					' equals the source of the current batch.
					If Integer.TryParse(recipientdata.Value.ExternalRecipientID, externalid) AndAlso recipientdata.Value.AttachNotesResult IsNot Nothing AndAlso recipientdata.Value.AttachNotesResult.IsSuccess AndAlso recipientdata.Value.Source = sendmailsource Then

						LetterENumerationCount += 1

						CreateFileTasks.Add(New HistoryAttachment With {
							.HistoryCategoryID = recipientdata.Value.MailingHistoryCategoryID,
							.MetaTag = $"{recipientdata.Key.ToString}_letter",
							.CreateDate = DateTime.Now.Date,
							.Note = $"{AttachmentName} - {recipientdata.Value.JobStatus.DocumentName}",
							.ParentID = externalid,
							.HistoryAttachments = New List(Of HistoryAttachmentDetail) From {
								New HistoryAttachmentDetail With {
									.File = New HistoryAttachmentFile With {
										.AzureFile = New AzureFileDefinition("working", recipientdata.Value.PreparationResult.Value.LocalPath),
										.MetaTag = $"{TransactionID}_{recipientdata.Value.JobStatus.DocumentName}_letter_{LetterENumerationCount}"
									}
								}
							}
						})

					End If

				Next

				'check size of the records
				If CreateFileTasks.Count > 0 Then

					' Tenant and prospect sources go to their own endpoints; any other source
					' throws, and the Catch turns that into the single general failure.
					If sendmailsource = SendMail.SendMailSource.RentManagerTenant Then

						letterResult = Await TenantModifier.AddTenantHistoryNotes(BlobService, RentManagerRestURL, RentManagerApiToken, CreateFileTasks)

					ElseIf sendmailsource = SendMail.SendMailSource.RentManagerProspect Then

						letterResult = Await ProspectModifier.AddProspectHistoryNotes(BlobService, RentManagerRestURL, RentManagerApiToken, CreateFileTasks)

					Else

						If sendmailsource = SendMail.SendMailSource.Custom Then
							Throw New NotImplementedException($"Not implemented source [{sendmailsource}] in MailStatusAttachmentHelper.{NameOf(Process)}.")
						Else
							Throw New NotSupportedException($"Not supported source [{sendmailsource}] in MailStatusAttachmentHelper.{NameOf(Process)}.")
						End If

					End If

				End If

				'build result
				' - summary information
				Dim itemMessage As String = Nothing
				Dim conMessage As String = String.Empty
				Dim letterResultFail As Boolean = False
				Dim success As Boolean = False
				Dim apiresponse As String = Nothing
				' This loop covers every prepared result in AttachRecipients, not only those sent
				' in this batch; results with no matching response fall to the last branch and are
				' reported with their stored AttachNotesResult.Message.
				For Each recipientdata In AttachRecipients

					letterResultFail = False
					success = False
					' Each recipient starts as a failure with the missing-file message, which is
					' replaced only when the response confirms a file path.
					apiresponse = ApiResultFailureValue
					conMessage = "Attachment failed; Note attachment file information is missing from response."

					' The 7 characters stripped are "_letter"; a 36-character GUID plus "_letter"
					' is 43 long, and its first 36 characters parse back to the key. A prefix that
					' is not a GUID makes Guid.Parse throw.
					Dim attachmentAPIResult = letterResult.FirstOrDefault(Function(x) x.Request.MetaTag.EndsWith("_letter") AndAlso Guid.Parse(x.Request.MetaTag.Substring(0, x.Request.MetaTag.Length - 7)) = recipientdata.Key)
					If attachmentAPIResult IsNot Nothing Then

						letterResultFail = True

						' ReturnCode 0 means the API accepted the request; success also requires
						' the first returned attachment to carry a non-empty File.Path, otherwise
						' the entry keeps the missing-file message.
						If attachmentAPIResult.PFDataResponse.ReturnCode = 0 Then

							If letterResultFail Then

								itemMessage = $"Attach {AttachmentName} history/note for {recipientdata.Value.JobStatus.RecipientName}"

								If Not String.IsNullOrEmpty(
									attachmentAPIResult.Response.HistoryAttachments?.FirstOrDefault()?.File?.Path
								) Then
									success = True
								End If

							End If

							If success Then
								apiresponse = ApiResultSuccessValue
								conMessage = String.Empty
							End If

							AttachHistoryResults.Add(New SendMailResult(Of T) With {
								.ApiResponse = apiresponse,
								.IsSuccess = success,
								.ItemMessage = itemMessage,
								.ConclusionMessage = conMessage,
								.Recipient = recipientdata.Value
							})

						Else

							'error response
							AttachHistoryResults.Add(New SendMailResult(Of T) With {
								.ApiResponse = ApiResultFailureValue,
								.IsSuccess = False,
								.ItemMessage = $"Attach {AttachmentName} history/note for {recipientdata.Value.JobStatus.RecipientName}",
								.ConclusionMessage = $"(Add {AttachmentName} history/note) {attachmentAPIResult.PFDataResponse.ErrorMessage}",
								.Recipient = recipientdata.Value
							})

						End If

					Else

						'fill in error sendmail address
						AttachHistoryResults.Add(New SendMailResult(Of T) With {
							.ApiResponse = ApiResultFailureValue,
							.IsSuccess = False,
							.ItemMessage = $"Attach {AttachmentName} history/note for {recipientdata.Value.JobStatus.RecipientName}",
							.ConclusionMessage = recipientdata.Value.AttachNotesResult.Message,
							.Recipient = recipientdata.Value
						})

					End If

				Next

			Next

		Catch ex As Exception

			' The log entry carries the transaction ID and attachment name for correlation, and
			' the result entry added next has no Recipient because the failure belongs to no
			' single recipient.
			Logger.LogError(ex, "MailStatus Transaction Log: {0}; Exception occurred attaching {1} Notes To History; {2}", TransactionID, AttachmentName, ex.Message)

			AttachHistoryResults.Add(New SendMailResult(Of T) With {
				.ApiResponse = ApiResultFailureValue,
				.IsSuccess = False,
				.ItemMessage = $"Attach {AttachmentName} history/note",
				.ConclusionMessage = ex.Message
			})

		End Try

		' Entries come in batch order, and a prepared recipient appears once for each source
		' batch.
		Return AttachHistoryResults

	End Function

End Class
