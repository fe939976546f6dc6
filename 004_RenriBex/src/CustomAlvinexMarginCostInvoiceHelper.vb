' Prices each successfully sent mailing and attaches an invoice detail line to its mail response.
' Compute gets one per-mailing margin for the request's document class, enclosure and confirmation
' options. It adds that margin to each response's provider cost, applies a 1.1% uplift and writes
' the result into the invoice detail. Failures are recorded on the individual result, and the loop
' goes on.
Imports Alvinex.Core.Models
Imports Alvinex.Core.Models.SendMail
Imports Microsoft.Extensions.Logging
Imports Microsoft.Extensions.Logging.Abstractions

Public Class CustomAlvinexMarginCostInvoiceHelper

  Private _connectionString As String

  Public Sub New(connectionString As String)
    _connectionString = connectionString
  End Sub

  Public Enum MailingFeePropertyMethod
    [int] = 0
    PropertyManagementCompany = 0
    ThisPropertyID = 1
    Recipient = 2
  End Enum

  Public Function Compute(Of TMailRecipient As ICustomRecipient)(ByRef mailingResults As IList(Of SendMailResult(Of TMailRecipient)), sendMailRequest As ISendMailRequest, ClientID As Integer, letterName As String, AlvinexInvoiceChargeTypeID As Integer, AlvinexInvoicePropertyID As Integer, ApiResultFailureValue As String, outerLogger As ILogger) As Boolean
    Dim lobMailing As New Mail(Nothing)
    Dim efSendingMargin = 0D
    ' GetAlvinexMargin is called once per batch, so every recipient in the batch gets the same
    ' margin.
    Dim marginAndCostResult = lobMailing.GetAlvinexMargin(_connectionString, sendMailRequest.DocumentClassText, sendMailRequest.IncludeEnclosure, sendMailRequest.Enclosure, sendMailRequest.IncludeConfirmationOfMailing)

    ' A nonzero return code sets the margin to zero, so the charge is based on the provider cost
    ' alone.
    If marginAndCostResult.ReturnCode = 0 Then
      efSendingMargin = marginAndCostResult.TotalCost
    Else
      efSendingMargin = 0
    End If

    Dim success As Boolean = True
    Dim _logger As ILogger = If(outerLogger, NullLogger.Instance)

    For Each mailingResult In mailingResults

      ' Responses that did not succeed are skipped and get no cost or invoice detail.
      If mailingResult.MailResponse.Status <> Mail.MailResponse.MailResponseStatus.Success Then
        Continue For
      End If

      Dim mailResponse As Mail.MailResponse = mailingResult.MailResponse
      Dim lobRecipient As TMailRecipient = mailingResult.Recipient
      Dim lobMargin As Decimal

      mailResponse.AlvinexCost = efSendingMargin

      Try

        ' Worked example: provider cost 0.80 plus margin 0.40 is 1.20, times 1.011 is 1.2132,
        ' which rounds to 1.21. Decimal Math.Round sends exact midpoints to the even digit.
        lobMargin = Math.Round((mailResponse.ProviderCost + mailResponse.AlvinexCost) * 1.011D, 2)

        Dim description As String = "Mailing: " & lobRecipient.FullNameWithSpace & " - " & letterName & " - " & sendMailRequest.DocumentClassText & "; (REF#" & mailResponse.JobID.ToString & ")"


        ' The invoice, detail, account and inventory IDs are set to -1. MetaTag holds the job ID,
        ' which ties the line back to its mailing.
        mailResponse.AlvinexInvoiceDetail = New InvoiceDetail()
        With mailResponse.AlvinexInvoiceDetail
          .InvoiceID = -1
          .InvoiceDetailID = -1
          .AccountID = -1
          .ChargeTypeID = AlvinexInvoiceChargeTypeID
          .Comment = description
          .InventoryItemID = -1
          .PropertyID = AlvinexInvoicePropertyID
          .Quantity = 1
          .UnitCost = lobMargin
          .MetaTag = mailingResult.MailResponse.JobID.ToString
          .CostCode = lobRecipient.CostCode
        End With

      Catch ex As Exception
        ' The mail has already gone out at this point, so the conclusion still reports it as sent.
        ' Only the billing step is marked failed, and the overall return becomes False.
        success = False
        _logger.LogError(ex, "Unexpected error occurred in Alvinex margin cost bill and invoice calculation.")
        mailingResult.ApiResponse = ApiResultFailureValue
        mailingResult.IsSuccess = False
        mailingResult.ItemMessage = "Error calculating margin, cost for Alvinex bill and invoice."
        mailingResult.ConclusionMessage = $"Mail Sent to {lobRecipient.FullNameWithSpace}"
        Continue For

      End Try

    Next

    Return success
  End Function

End Class
