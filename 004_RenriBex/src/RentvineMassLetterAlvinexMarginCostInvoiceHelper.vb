Imports Alvinex.Core.Models
Imports Alvinex.Core.Models.Commands.SendMail
Imports Alvinex.Core.Models.SendMail

Imports Microsoft.Data.SqlClient
Imports Microsoft.Extensions.Logging
Imports Microsoft.Extensions.Logging.Abstractions
Imports Newtonsoft.Json
Imports RestSharp

''' <summary>
''' Builds one invoice line for each successfully sent item, priced as (provider cost + margin) ×
''' 1.011 and rounded to two decimals.
''' </summary>
Public Class RentvineMassLetterAlvinexMarginCostInvoiceHelper
    Private _connectionString As String

    Public Sub New(connectionString As String)
        _connectionString = connectionString
    End Sub

    Enum MailingFeePropertyMethod
        ''' <summary>
        ''' [int] and PropertyManagementCompany both equal 0, so they compare equal; ThisPropertyID
        ''' is 1 and Recipient is 2.
        ''' </summary>
        [int] = 0
        PropertyManagementCompany = 0
        ThisPropertyID
        Recipient
    End Enum

    ''' <summary>
    ''' Performs Alvinex margin, cost calculations for each successfully sent item when creating a MailResult object.
    ''' </summary>
    ''' <param name="mailingResults"></param>
    ''' <param name="sendMailRequest"></param>
    ''' <param name="ClientID"></param>
    ''' <param name="letterName"></param>
    ''' <param name="AlvinexInvoiceChargeTypeID"></param>
    ''' <param name="AlvinexInvoicePropertyID"></param>
    ''' <param name="ApiResultFailureValue"></param>
    ''' <param name="outerLogger"></param>
    ''' <returns></returns>
    Public Function Compute(Of TMailRecipient As IRentvineMassLetterRecipient)(ByRef mailingResults As IList(Of SendMailResult(Of TMailRecipient)), sendMailRequest As ISendMailRequest, ClientID As Integer, letterName As String, AlvinexInvoiceChargeTypeID As Integer, AlvinexInvoicePropertyID As Integer, ApiResultFailureValue As String, outerLogger As ILogger) As Boolean
        Dim mailer As New Mail(Nothing)
        Dim _alvinexMarginCost As Decimal = 0

        Dim queryResult As MailCostModel = mailer.GetAlvinexMargin(_connectionString, sendMailRequest.DocumentClassText, sendMailRequest.IncludeEnclosure, sendMailRequest.Enclosure, sendMailRequest.IncludeConfirmationOfMailing)

        ' A nonzero ReturnCode leaves the margin at 0, so items are still invoiced at provider
        ' cost plus 1.1%.
        If queryResult.ReturnCode <> 0 Then
            'Impose a default margin, cost of 0 in case the query above fails.
            _alvinexMarginCost = 0@
        Else
            _alvinexMarginCost = queryResult.TotalCost
        End If

        '1. Make sure total CorePF item is Success = true only when ALL items are true.
        '2. Log any error that occurs
        'Customizing success logic for bills and invoices.
        Dim allItemsAreSuccess As Boolean = True
        ' Falls back to NullLogger so the error path can log without a null check.
        Dim logger As ILogger = If(outerLogger, NullLogger.Instance)

        ' For each successfully sent document, perform calculations to generate the Alvinex margin invoice detail.
        '           Also, log failures and mark the item as failed if the cost calculation fails.
        For Each mailingResult In mailingResults
            ' Items that were not sent are left untouched and do not affect the returned flag.
            If mailingResult.MailResponse.Status = Mail.MailResponse.MailResponseStatus.Success Then

                Dim totalCost As Decimal

                Dim providerCost As Decimal
                Dim alvinexCost As Decimal

                Dim theMailResponse As Mail.MailResponse = mailingResult.MailResponse

                Dim theRecipient As TMailRecipient = mailingResult.Recipient

                ' Every item gets the same margin, looked up once for the whole request.
                theMailResponse.AlvinexCost = _alvinexMarginCost

                providerCost = theMailResponse.ProviderCost
                alvinexCost = theMailResponse.AlvinexCost

                Try
                    ' Provider 1.20 + margin 0.50 = 1.70 × 1.011 = 1.7187, which rounds to 1.72;
                    ' exact midpoints round to even by default.
                    totalCost = Math.Round((providerCost + alvinexCost) * 1.011D, 2)

                    Dim comment As String = $"Mailing: {theRecipient.FullNameWithSpace} - {letterName} - {sendMailRequest.DocumentClassText}; (REF#{theMailResponse.JobID.ToString()})"

                    theMailResponse.AlvinexInvoiceDetail = New InvoiceDetail()
                    With theMailResponse.AlvinexInvoiceDetail
                        .InvoiceID = -1
                        .InvoiceDetailID = -1
                        .AccountID = -1
                        .ChargeTypeID = AlvinexInvoiceChargeTypeID
                        .Comment = comment
                        .InventoryItemID = -1
                        .PropertyID = AlvinexInvoicePropertyID
                        .Quantity = 1D
                        .UnitCost = totalCost
                        .MetaTag = mailingResult.MailResponse.JobID.ToString()
                        .CostCode = theRecipient.CostCode
                    End With
                Catch ex As Exception
                    ' Only this item is marked failed; the loop goes on with the rest.
                    allItemsAreSuccess = False
                    logger.LogError(ex, "Unexpected error occurred in Alvinex margin cost bill and invoice calculation.")

                    mailingResult.ApiResponse = ApiResultFailureValue ' must return Failure if fail

                    'Set all values for mailingResult object to failed
                    mailingResult.IsSuccess = False
                    mailingResult.ItemMessage = $"Error calculating margin, cost for Alvinex bill and invoice."
                    mailingResult.ConclusionMessage = $"Mail Sent to {theRecipient.FullNameWithSpace}"
                End Try

            End If
        Next mailingResult

        ' True when nothing failed, including when the list is empty or no item was sent.
        Return allItemsAreSuccess
    End Function

End Class
