' For each mailing that succeeded, this prices the Alvinex charge and attaches one vendor bill
' line and one invoice line to its mail response. The margin is looked up once through Mail from
' the request's document options. That margin and the same surcharge formula then apply to every
' recipient. The bill line's property and unit follow the chosen MailingFeePropertyMethod, while
' the invoice line goes to one fixed property. A failure for one recipient is logged and recorded
' on that result without stopping the loop, and the Boolean return is False if any successful
' mailing failed to get its lines.
Imports Alvinex.Core.Models.SendMail
Imports Microsoft.Extensions.Logging
Imports Microsoft.Extensions.Logging.Abstractions

Public Class RentManagerAlvinexMarginCostBillAndInvoiceHelper
    Private _connectionString As String

    ''' <summary>
    ''' Chooses where the bill line is charged: the management company's property and unit, the
    ''' caller-supplied property and unit, or the recipient's own property and unit.
    ''' </summary>
    Public Enum MailingFeePropertyMethod
        PropertyManagementCompany = 0
        ThisPropertyID = 1
        Recipient = 2
    End Enum

    Public Sub New(connectionString As String)
        _connectionString = connectionString
    End Sub


    ''' <summary>
    ''' Items of mailingResults are changed in place; the list reference itself is never reassigned
    ''' even though it is passed ByRef.
    ''' </summary>
    Public Function Compute(Of TMailRecipient As IRentManagerRecipient)(
        ByRef mailingResults As IList(Of SendMailResult(Of TMailRecipient)),
        sendMailRequest As ISendMailRequest, ClientID As Integer,
        RentManagerLetterName As String, VendorProps As Vendor.VendorPaymentProperties,
        AlvinexBillGLAccountID As Integer, MailingFeePropertyType As MailingFeePropertyMethod,
        PropertyManagementCompanyPropertyID As Integer, PropertyManagementCompanyUnitID As Integer,
        ThisPropertyID As Integer, ThisPropertyUnitID As Integer, AlvinexInvoiceChargeTypeID As Integer, AlvinexInvoicePropertyID As Integer,
        ApiResultFailureValue As String,
        outerLogger As ILogger) As Boolean
        Dim DataAccess As New Mail(Nothing)
        Dim MarginAmount As Decimal = 0

        'STEP1: Get the Alvinex margin
        Dim myCost As MailCostModel =
            DataAccess.GetAlvinexMargin(_connectionString, sendMailRequest.DocumentClassText, sendMailRequest.IncludeEnclosure,
                                           sendMailRequest.Enclosure, sendMailRequest.IncludeConfirmationOfMailing)
        ' A nonzero ReturnCode gives a margin of 0, so bills are still built from the provider
        ' cost plus the surcharge.
        If myCost.ReturnCode = 0 Then
            MarginAmount = myCost.TotalCost
        Else
            MarginAmount = 0
        End If

        'STEP2: Create the bill detail, invoice detail, and the total dictionary object. The Mail object will convert the total dictionary object values into bill objects, and the invoice object values into invoice detail objects.
        Dim isSuccess = True
        Dim logger As ILogger = If(outerLogger, NullLogger.Instance)
        ' Only responses with Success status are priced; all other results pass through untouched
        ' and cannot make the method return False.
        For Each mailResult As SendMailResult(Of TMailRecipient) In mailingResults
            If mailResult.MailResponse.Status = Mail.MailResponse.MailResponseStatus.Success Then
                With mailResult.MailResponse
                    Dim passMailRecipient As TMailRecipient = mailResult.Recipient
                    .AlvinexCost = MarginAmount
                    Try
                        ' Provider cost plus margin is raised by 1.1% and rounded to cents, for
                        ' example (1.20 + 0.50) * 1.011 = 1.7187, which gives 1.72. Math.Round
                        ' rounds half to even by default, so 1.725 would become 1.72.
                        Dim amt As Decimal = Math.Round((.ProviderCost + .AlvinexCost) * 1.011D, 2)
                        ' The bill and the invoice share this text, and the JobID in it links both
                        ' lines back to the mailing.
                        Dim strComment As String = _
                            "Mailing: " & passMailRecipient.FullNameWithSpace & " - " & RentManagerLetterName & " - " & sendMailRequest.DocumentClassText & "; (REF#" & .JobID.ToString() & ")"

                        .AlvinexBillDetail = New BillDetail
                        ' These -1 values remain if MailingFeePropertyType holds a value outside
                        ' the three enum members.
                        Dim billPropertyID As Integer = -1
                        Dim billUnitID As Integer = -1
                        Select Case MailingFeePropertyType
                            Case MailingFeePropertyMethod.PropertyManagementCompany
                                billPropertyID = PropertyManagementCompanyPropertyID
                                billUnitID = PropertyManagementCompanyUnitID
                            Case MailingFeePropertyMethod.ThisPropertyID
                                billPropertyID = ThisPropertyID
                                billUnitID = ThisPropertyUnitID
                            Case MailingFeePropertyMethod.Recipient
                                billPropertyID = passMailRecipient.PropertyID
                                billUnitID = passMailRecipient.UnitID
                        End Select
                        With .AlvinexBillDetail
                            .AccountID = VendorProps.VendorID
                            .Amount = amt
                            .BillDetailID = -1
                            .BillID = -1
                            .Comment = strComment
                            .GLAccountID = AlvinexBillGLAccountID
                            .PropertyID = billPropertyID
                            .UnitID = billUnitID
                            .Is1099 = VendorProps.Is1099
                            ' The JobID is also stored as the MetaTag on both the bill and the
                            ' invoice line, which ties the pair to a single mail job.
                            .MetaTag = mailResult.MailResponse.JobID.ToString
                        End With

                        ''STEP3: Create the invoice detail
                        Dim chargePostedDate As Date = DateTime.Now

                        .AlvinexInvoiceDetail = New InvoiceDetail
                        With .AlvinexInvoiceDetail
                            .InvoiceID = -1
                            .InvoiceDetailID = -1
                            .AccountID = -1
                            .ChargeTypeID = AlvinexInvoiceChargeTypeID
                            .Comment = strComment
                            .InventoryItemID = -1
                            ' The invoice always goes to AlvinexInvoicePropertyID, whatever
                            ' MailingFeePropertyType is.
                            .PropertyID = AlvinexInvoicePropertyID
                            .Quantity = 1
                            ' With Quantity 1 and UnitCost equal to the bill amount, the invoice
                            ' total matches the bill line exactly.
                            .UnitCost = amt
                            .MetaTag = mailResult.MailResponse.JobID.ToString
                        End With
                    Catch ex As Exception
                        ' The result is marked failed while the conclusion message still reports
                        ' the mail as sent, because the mailing itself succeeded before pricing
                        ' began.
                        isSuccess = False
                        logger.LogError(ex, "Unexpected error occurred in Alvinex margin cost bill and invoice calculation.")
                        mailResult.ApiResponse = ApiResultFailureValue
                        mailResult.IsSuccess = False
                        mailResult.ItemMessage = "Error calculating margin, cost for Alvinex bill and invoice."
                        mailResult.ConclusionMessage = String.Format("Mail Sent to {0}", passMailRecipient.FullNameWithSpace)
                    End Try
                End With
            End If
        Next
        Return isSuccess
    End Function
End Class
