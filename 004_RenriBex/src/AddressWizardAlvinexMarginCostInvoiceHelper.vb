' Prices each sent mailing for invoicing. Compute looks up one Alvinex margin for the whole
' request and stamps it on every result whose MailResponse status is zero. For those results it
' works out a tenant charge from provider cost plus that margin and attaches a new InvoiceDetail
' that carries placeholder IDs and the job ID as a cross-reference tag. Results are changed in
' place. A failure on one recipient marks that result as failed and makes the return value False,
' but the loop keeps going.
Imports Microsoft.Extensions.Logging
Imports Microsoft.Extensions.Logging.Abstractions
Imports Alvinex.Core.Models.SendMail
Imports System.Math

Public Class AddressWizardAlvinexMarginCostInvoiceHelper
    ''' <summary>
    ''' Connection string used for the margin lookup in Compute.
    ''' </summary>
    Private _connectionString As String

    Public Enum MailingFeePropertyMethod
        PropertyManagementCompany
        ThisPropertyID 'Instead of the property associated with the recipient. Will likely be AddressWizard's sender property ID
        Recipient
    End Enum

    Public Sub New(connectionString As String)
        _connectionString = connectionString
    End Sub

    ''' <returns>True if no errors calculating margin and costs, false if errors.</returns>
    Public Function Compute(Of TMailRecipient As IAddressWizardRecipient)(
        ByRef mailingResults As IList(Of SendMailResult(Of TMailRecipient)),
        sendMailRequest As ISendMailRequest,
        ClientID As Integer,
        letterName As String,
        AlvinexInvoiceChargeTypeID As Integer,
        AlvinexInvoicePropertyID As Integer,
        ApiResultFailureValue As String,
        outerLogger As ILogger
    ) As Boolean
        Dim oMail As New Mail(Nothing)

        Dim estMarginCost As Decimal = 0
        Dim isSuccess As Boolean = True

        ' The margin depends only on request-level options, so it is fetched once and shared by
        ' every recipient. A non-zero ReturnCode is treated as no margin rather than as an error,
        ' so charges then cover the provider cost alone.
        Dim margin = oMail.GetAlvinexMargin(_connectionString, sendMailRequest.DocumentClassText, sendMailRequest.IncludeEnclosure, sendMailRequest.Enclosure, sendMailRequest.IncludeConfirmationOfMailing)
        If margin.ReturnCode <> 0 Then
            estMarginCost = 0
        Else
            estMarginCost = margin.TotalCost
        End If

        Dim logger = If(outerLogger, NullLogger.Instance)
        For Each m In mailingResults
            ' Only results with Status 0 get costs and an invoice detail; all others keep the
            ' fields they already had.
            If m.MailResponse.Status = 0 Then
                With m.MailResponse
                    .AlvinexCost = estMarginCost
                    Dim addressBlock As TMailRecipient = m.Recipient
                    Try

                        'Estimate cost/charges to tenant for transaction.
                        Dim tenantChargeAmt As Decimal = Round((.ProviderCost + .AlvinexCost) * 1.011D, 2)

                        Dim invoiceComment As String = "Mailing: " & addressBlock.FullNameWithSpace & " - " & sendMailRequest.DocumentClassText & "; (REF#" & .JobID.ToString() & ")"

                        .AlvinexInvoiceDetail = New InvoiceDetail() ' To set default values in constructor.
                        With .AlvinexInvoiceDetail
                            .InvoiceID = -1 'Unknown. Populated when consolidated report function runs
                            .InvoiceDetailID = -1
                            .AccountID = -1
                            .ChargeTypeID = AlvinexInvoiceChargeTypeID
                            .Comment = invoiceComment
                            .InventoryItemID = -1
                            .PropertyID = AlvinexInvoicePropertyID
                            .Quantity = 1
                            .UnitCost = tenantChargeAmt
                            .MetaTag = m.MailResponse.JobID.ToString() ' JobID is how we will cross reference this bill/invoice with who should be invoiced at the consolidate reporting step.
                        End With
                    Catch ex As Exception
                        isSuccess = False
                        logger.LogError(ex, "Unexpected error occurred in Alvinex margin cost bill and invoice calculation.")

                        ' addressBlock is declared before the Try so it is still available here.
                        ' The failure is recorded on the result itself, which tells callers which
                        ' recipient failed, and the loop moves on to the next result.
                        m.ApiResponse = ApiResultFailureValue
                        m.IsSuccess = False
                        m.ItemMessage = "Error calculating margin, cost for Alvinex bill and invoice."
                        m.ConclusionMessage = $"Mail Sent to {addressBlock.FullNameWithSpace}"
                    End Try
                End With
            End If
        Next

        Return isSuccess
    End Function
End Class
