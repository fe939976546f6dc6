' Builds an invoice line for each mailing that was sent. One margin is looked up for the request's
' document class and enclosure options, and the same margin is applied to every result whose
' MailResponse.Status is 0. For each such result, the margin is stored as AlvinexCost and an
' InvoiceDetail is built from provider cost plus margin. An exception on one item marks only that
' result as failed and makes Compute return False, and the remaining items are still processed.
Imports Alvinex.Core.Models.SendMail
Imports Microsoft.Extensions.Logging
Imports Microsoft.Extensions.Logging.Abstractions

Public Class ManageAmericaAlvinexMarginCostInvoiceHelper
    Private _connectionString As String

    Public Enum MailingFeePropertyMethod
        int = 0
        PropertyManagementCompany = 0
        ThisPropertyID = 1
        Recipient = 2
    End Enum


    Public Sub New(connectionString As String)
        _connectionString = connectionString
    End Sub

    Public Function Compute(Of TMailRecipient As {IManageAmericaRecipient})(ByRef mailingResults As IList(Of SendMailResult(Of TMailRecipient)),
    ByVal sendMailRequest As ISendMailRequest,
    ByVal ClientID As Integer,
    ByVal letterName As String,
    ByVal AlvinexInvoiceChargeTypeID As Integer,
    ByVal AlvinexInvoicePropertyID As Integer,
    ByVal ApiResultFailureValue As String,
    outerLogger As ILogger) As Boolean
        Dim moMail As New Mail(Nothing)
        Dim lnDecAlvinexPrice As Decimal = 0
        Dim AlvinexCostResult = moMail.GetAlvinexMargin(_connectionString,
                                    sendMailRequest.DocumentClassText,
                sendMailRequest.IncludeEnclosure, sendMailRequest.Enclosure,
                sendMailRequest.IncludeConfirmationOfMailing)
        If AlvinexCostResult.ReturnCode <> 0 Then
            'this keeps billing from working for a single error however i do not want to accidently bill for 0 dollars error or no
            lnDecAlvinexPrice = 0
        Else
            lnDecAlvinexPrice = AlvinexCostResult.TotalCost
        End If
        Dim mailingResult = True
        ' A missing logger is replaced with NullLogger, so the error logging below needs no null
        ' check.
        Dim myLogger As ILogger = If(outerLogger,  NullLogger.Instance )
        For Each result In mailingResults
            ' Results with any other status are left untouched and do not affect the return value.
            If result.MailResponse.Status = 0 Then
                Dim MailingResponse = result.MailResponse
                Dim item = result.Recipient
                MailingResponse.AlvinexCost = lnDecAlvinexPrice
                Try
                    ' Math.Round with two arguments uses banker's rounding. For example, provider
                    ' cost 0.80 plus margin 0.50 is 1.30, and 1.30 × 1.011 = 1.3143, which rounds
                    ' to 1.31.
                    Dim lnAlvinexInvoiceAmount = Math.Round((MailingResponse.ProviderCost + MailingResponse.AlvinexCost) * 1.011D, 2)
                    Dim AlvinexInvoiceComment = $"Mailing: {item.FullNameWithSpace} - {letterName} - {sendMailRequest.DocumentClassText}; (REF#{ MailingResponse.JobID.ToString()})"
                    ' MetaTag holds the mailing JobID, which ties the invoice detail back to its
                    ' mailing job.
                    MailingResponse.AlvinexInvoiceDetail = New InvoiceDetail With {
                        .InvoiceID = -1, 'NOTE this ID and the line after comment are to track them when inserting the invoice
                        .InvoiceDetailID = -1, 'NOTE this ID and the line after comment are to track them when inserting the invoice
                        .AccountID = -1,
                        .ChargeTypeID = AlvinexInvoiceChargeTypeID,
                        .Comment = AlvinexInvoiceComment,
                        .InventoryItemID = -1,
                        .PropertyID = AlvinexInvoicePropertyID,
                        .Quantity = 1,
                        .UnitCost = lnAlvinexInvoiceAmount,
                        .MetaTag = result.MailResponse.JobID.ToString,
                        .CostCode = item.CostCode
                    }
                Catch ex As Exception
                    ' AlvinexCost was already set before the exception. Only the result's status
                    ' fields change here, and the loop goes on to the next result.
                    mailingResult = False
                    myLogger.LogError(ex, "Unexpected error occurred in Alvinex margin cost bill and invoice calculation.")
                    result.ApiResponse = ApiResultFailureValue
                    result.IsSuccess = False
                    result.ItemMessage = "Error calculating margin, cost for Alvinex bill and invoice."
                    result.ConclusionMessage = $"Mail Sent to {item.FullNameWithSpace}"
                End Try
            End If
        Next
        Return mailingResult
    End Function

End Class
