Imports System.IO
Imports System.Xml.Linq
Imports Alvinex.Core.BlobStorage
Imports Alvinex.Core.Models.SendMail

' Sending letters through Click2Mail (the Click2Mail stand-in of stubs/Hosts) and logging the
' attempts in the service's database (the SQL Server stand-in).
Public Class MailingSendJobsTests

    Private Shared ReadOnly ReturnAddress As New ClientInfo With {
        .ClientID = 7101, .CompanyName = "Harbor Property Management", .Street1 = "400 Dock Rd",
        .City = "Portland", .StateCode = "OR", .PostalCode = "97209"}

    ' One letter goes through the four chained calls (document, address list, job, submit); the
    ' submitted job comes back with its ID and the mail house's cost, and the local PDF is deleted.
    <Fact>
    Public Sub OneLetterIsMailedThroughClick2Mail()
        Dim pdf = LetterPdf(2)
        Dim api As New C2MSingleApi(Nothing, C2MUrl, C2MUserName, C2MUserPassword)

        Dim response = api.runComplete(Recipient("Ada", "Lovelace", "12 Main St"), "MF-7101-1", ReturnAddress,
                                       "Late Rent Notice", 0, LetterRequest(), pdf, True)

        Assert.True(Mail.MailResponse.MailResponseStatus.Success = response.Status, response.ErrorMessage)
        Assert.True(response.JobID > 0 AndAlso response.AddressListID > 0)
        Assert.True(response.ProviderCost > 0D)
        Assert.False(File.Exists(pdf))
        Dim info = XDocument.Parse(New C2MJob.job().GetJobInfo(C2MUrl, C2MAuth, response.JobID).ReturnDataAsXML)
        Assert.Equal("9", info.Descendants("jobStatus").First().Value)
    End Sub

    ' A letter kept in blob storage is sent in two steps, the job made and then submitted; the
    ' submit takes the mail house's cost and closes the recipient's attempt row as successful with
    ' the job.
    <Fact>
    Public Async Function LetterInBlobStorageIsSubmittedAndLogged() As Task
        Dim letter As New AzureFileDefinition("letters", $"{Guid.NewGuid()}.pdf", "letter.pdf", "application/pdf")
        Await SaveBlob(letter.Container, letter.Blob, MakePdf(1))
        Dim sendMailId = Guid.NewGuid()
        Dim recipient = MailingLetters.Recipient("Ada", "Byron", "7 Analytical Engine Rd")
        Dim api As New C2MSingleApi(Blobs(), C2MUrl, C2MUserName, C2MUserPassword)

        Dim created = Await api.runPartialPreSubmit(recipient, "MF-7101-3", ReturnAddress, "Late Rent Notice", 0, LetterRequest(), letter)
        Assert.True(created.Status = Mail.MailResponse.MailResponseStatus.CreateJobSuccess, created.ErrorMessage)
        SendMail.BeginSendMailC2MLog(sendMailId, recipient.RecipientID, 0, SqlConnectionString)
        Dim submitted = api.runPartialSubmit(sendMailId, recipient.RecipientID, 0, SqlConnectionString, LetterRequest(), created)

        Assert.Equal(Mail.MailResponse.MailResponseStatus.Success, submitted.Status)
        Assert.Equal(created.JobID, submitted.JobID)
        Assert.True(submitted.ProviderCost > 0D)
        Dim row = New SQLServerHelper().GetDataTable(SqlConnectionString,
            $"Select IsSuccess, JobID From SendMailC2MLog Where SendMailID = '{sendMailId}' And RecipientID = '{recipient.RecipientID}'").Rows.Cast(Of DataRow).Single()
        Assert.Equal((True, created.JobID), (CBool(row("IsSuccess")), CInt(row("JobID"))))
    End Function

    ' A submit the mail house refuses (here an unknown job) is reported as SubmitJobFailed and the
    ' recipient's attempt row in SendMailC2MLog is closed as failed with the reply; a refusal for an
    ' address that cannot be mailed (no street) is told apart as SubmitJobFailedBadAddress.
    <Fact>
    Public Sub RefusedSubmitIsLoggedAsFailed()
        Dim sendMailId = Guid.NewGuid()
        Dim recipientId = Guid.NewGuid()
        SendMail.BeginSendMailC2MLog(sendMailId, recipientId, 1, SqlConnectionString)
        Dim api As New C2MSingleApi(Nothing, C2MUrl, C2MUserName, C2MUserPassword)

        Dim response = api.runPartialSubmit(
            sendMailId, recipientId, 1, SqlConnectionString, LetterRequest(),
            New Mail.MailResponse With {.JobID = 999999999, .AddressListID = 5, .Status = Mail.MailResponse.MailResponseStatus.CreateJobSuccess})

        Assert.Equal(Mail.MailResponse.MailResponseStatus.SubmitJobFailed, response.Status)
        Assert.Contains("999999999", response.ErrorMessage)
        Dim row = New SQLServerHelper().GetDataTable(SqlConnectionString,
            $"Select IsSuccess, Response, JobID From SendMailC2MLog Where SendMailID = '{sendMailId}' And RecipientID = '{recipientId}' And RetryAttempt = 1").Rows.Cast(Of DataRow).Single()
        Assert.False(CBool(row("IsSuccess")))
        Assert.Contains("not found", CStr(row("Response")))
        Assert.True(IsDBNull(row("JobID")))

        Dim noStreet = api.runComplete(Recipient("Nora", "Street", ""), "MF-7101-2", ReturnAddress, "Late Rent Notice", 0, LetterRequest(), LetterPdf(1), True)
        Assert.Equal(Mail.MailResponse.MailResponseStatus.SubmitJobFailedBadAddress, noStreet.Status)
    End Sub

    ' A batch: one PDF with the successful recipients' letters back to back, one job per recipient
    ' pointing at its pages (a failed recipient takes no pages), created, uploaded and submitted;
    ' the mail house reads the batch back without errors, one submitted job per recipient.
    <Fact>
    Public Sub BatchOfLettersIsSubmittedThroughClick2Mail()
        Dim recipients As New Dictionary(Of LetterRecipients, PFResult(Of AzureFileDefinition)) From {
            {Recipient("Grace", "Hopper", "1 Navy Way"), Letter(3)},
            {Recipient("Alan", "Turing", "2 Bletchley Ln"), New PFResult(Of AzureFileDefinition) With {.IsSuccess = False}},
            {Recipient("Edsger", "Dijkstra", "3 Shortest Path"), Letter(2)}}
        Dim runner As New C2MBatchRunner(C2MUrl, C2MUserName, C2MUserPassword, "7101")

        Dim result = runner.Run(LetterPdf(5), recipients, LetterRequest(), "MF-7101-", New Date(2026, 3, 2, 9, 0, 0), "Lease Renewal")

        Assert.True(result.IsSuccess, result.ErrorMessage)
        Dim ranges = XDocument.Parse(result.RequestXML).Descendants("job").
            Select(Function(j) $"{j.Element("startingPage").Value}-{j.Element("endingPage").Value}")
        Assert.Equal({"1-3", "4-5"}, ranges)
        Dim status = runner.GetBatchStatus(result.BatchID)
        Assert.True(status.IsSuccess)
        Dim batch = New XMLHelper().Deserialize(Of C2MBatchStatus)(status.ResponseStatusXML)
        Assert.Equal({"MF-7101-20260302090000", "MF-7101-20260302090001"}, batch.Jobs.Select(Function(j) j.ProjectName))
        Assert.All(batch.Jobs, Sub(j) Assert.True(j.JobStatus = "9" AndAlso j.ProviderCost > 0D))
    End Sub

    ' Billing a send: the margin helper prices each mailed recipient (Click2Mail cost plus the
    ' class's margin and the confirmation-of-mailing margin, 1.1% on top) and charges it to the
    ' recipient's property; a failed mailing is not billed. The lines become the client's invoice in
    ' the service's Rent Manager and the service's bill in the client's Rent Manager, which
    ' references that invoice.
    <Fact>
    Public Sub MailedRecipientsAreInvoicedAndBilledInRentManager()
        Dim results = Mailed(Function(code) New RentManagerRecipient With {
            .FirstName = "Ann", .LastName = "Lee", .CostCode = code, .PropertyID = If(code = "A-1", 3, 4), .UnitID = If(code = "A-1", 30, 40)})
        Dim request = LetterRequest()
        request.IncludeConfirmationOfMailing = True

        Dim computed = New RentManagerAlvinexMarginCostBillAndInvoiceHelper(SqlConnectionString).Compute(
            results, request, 7101, "Late Rent Notice", New Vendor.VendorPaymentProperties With {.VendorID = 12, .Is1099 = True}, 60,
            RentManagerAlvinexMarginCostBillAndInvoiceHelper.MailingFeePropertyMethod.Recipient, 1, 1, 2, 2, 5, 1, "Failed", Nothing)

        Assert.True(computed)
        Dim billed = results.Take(2).Select(Function(r) r.MailResponse).ToList()
        Assert.Equal({(1.36D, 3, 30, "9101"), (1.65D, 4, 40, "9102")},
                     billed.Select(Function(m) (m.AlvinexBillDetail.Amount, m.AlvinexBillDetail.PropertyID, m.AlvinexBillDetail.UnitID, m.AlvinexBillDetail.MetaTag)))
        Assert.All(billed, Sub(m) Assert.Equal(0.35D, m.AlvinexCost))
        Assert.Null(results(2).MailResponse.AlvinexBillDetail)

        Dim billing As New Mail()
        Dim invoice As New Invoice With {.InvoiceDetails = billed.Select(Function(m) m.AlvinexInvoiceDetail).ToList()}
        Dim invoiced = billing.CreateClientInvoiceInAlvinexRentManager(7101, invoice, request.DocumentClassText, request.LayoutText, request.ProductionTimeText,
            request.EnvelopeText, request.ColorText, request.PaperTypeText, request.PrintOptionText, request.MailClassText, Nothing, True, "CC-1",
            RentManagerRestUrl, RentManagerApiToken, 1, True)
        Assert.True(invoiced.ReturnCode = 0, invoiced.ErrorMessage)
        Assert.True(invoice.InvoiceID > 0)
        Assert.StartsWith("2 Mailings: Letter 8.5 x 11", invoice.Comment)
        Assert.Equal({"9101", "9102"}, invoice.InvoiceDetails.Select(Function(d) d.MetaTag))
        Assert.All(invoice.InvoiceDetails, Sub(d) Assert.Equal(7101, d.AccountID))

        Dim bill As New Bill With {.Amount = billed.Sum(Function(m) m.AlvinexBillDetail.Amount), .BillDetails = billed.Select(Function(m) m.AlvinexBillDetail).ToList()}
        Dim billResult = billing.CreateAlvinexBillInClientRentManager(RentManagerRestUrl, RentManagerApiToken, bill, 12, "Vendor", "Check", "Default", 1,
                                                                   invoice.Comment, invoice.InvoiceID.ToString(), True)
        Assert.True(billResult.ReturnCode = 0, billResult.ErrorMessage)
        Assert.True(bill.ID > 0)
        Assert.Equal(invoice.InvoiceID.ToString(), bill.Reference)
        Assert.Equal({1.36D, 1.65D}, bill.BillDetails.Select(Function(d) d.Amount))
    End Sub

    ' The invoice-only margin helpers (custom letters, ManageAmerica, Rentvine) price each mailed
    ' recipient alike, here with the enclosure's margin added to the class's, and put the
    ' recipient's cost code on its invoice line so the client's invoice can be grouped by it.
    <Fact>
    Public Sub InvoiceOnlyMarginHelpersKeepEachRecipientsCostCode()
        Dim request = LetterRequest()
        request.IncludeEnclosure = True
        request.Enclosure = 1
        request.EnclosureText = "#9 Single Window"
        Dim custom = Mailed(Function(code) New CustomRecipient With {.FirstName = "Ann", .LastName = "Lee", .CostCode = code})
        Dim manageAmerica = Mailed(Function(code) New ManageAmericaRecipient With {.ResidentName = "Ann Lee", .CostCode = code})
        Dim rentvine = Mailed(Function(code) New RentvineMassLetterRecipient With {.CostCode = code})

        Assert.True(New CustomAlvinexMarginCostInvoiceHelper(SqlConnectionString).Compute(custom, request, 7101, "Notice", 5, 1, "Failed", Nothing))
        Assert.True(New ManageAmericaAlvinexMarginCostInvoiceHelper(SqlConnectionString).Compute(manageAmerica, request, 7101, "Notice", 5, 1, "Failed", Nothing))
        Assert.True(New RentvineMassLetterAlvinexMarginCostInvoiceHelper(SqlConnectionString).Compute(rentvine, request, 7101, "Notice", 5, 1, "Failed", Nothing))

        Dim expected = {"1.31 A-1 9101", "1.60 B-2 9102", "none"}
        Assert.Equal(expected, Lines(custom))
        Assert.Equal(expected, Lines(manageAmerica))
        Assert.Equal(expected, Lines(rentvine))
    End Sub

    ' The Address Wizard margin helper prices each mailed recipient of an Address Wizard letter the
    ' same way and names the recipient and the document class on its invoice line; a failed mailing
    ' is not invoiced.
    <Fact>
    Public Sub AddressWizardMarginHelperInvoicesEachMailedRecipient()
        Dim results = Mailed(Function(code) New AddressWizardRecipient With {.FirstName = "Ann", .LastName = "Lee", .CostCode = code})

        Assert.True(New AddressWizardAlvinexMarginCostInvoiceHelper(SqlConnectionString).Compute(results, LetterRequest(), 7101, "Notice", 5, 1, "Failed", Nothing))

        Assert.Equal({"1.26 9101 Mailing: Ann Lee - Letter 8.5 x 11; (REF#9101)", "1.55 9102 Mailing: Ann Lee - Letter 8.5 x 11; (REF#9102)", "none"},
                     results.Select(Function(r) r.MailResponse.AlvinexInvoiceDetail).
                         Select(Function(d) If(d Is Nothing, "none", $"{d.UnitCost:0.00} {d.MetaTag} {d.Comment}")))
    End Sub

    ''' <summary>Two mailed recipients (cost codes A-1 and B-2) and one whose mailing failed.</summary>
    Private Shared Function Mailed(Of T As IMailRecipient)(make As Func(Of String, T)) As IList(Of SendMailResult(Of T))
        Return {("A-1", 1D, 9101, Mail.MailResponse.MailResponseStatus.Success),
                ("B-2", 1.28D, 9102, Mail.MailResponse.MailResponseStatus.Success),
                ("A-1", 0D, 0, Mail.MailResponse.MailResponseStatus.CreateJobFailed)}.
            Select(Function(m) New SendMailResult(Of T) With {
                .Recipient = make(m.Item1), .MailResponse = New Mail.MailResponse With {.ProviderCost = m.Item2, .JobID = m.Item3, .Status = m.Item4}}).ToList()
    End Function

    Private Shared Function Lines(Of T As IMailRecipient)(results As IList(Of SendMailResult(Of T))) As IEnumerable(Of String)
        Return results.Select(Function(r) r.MailResponse.AlvinexInvoiceDetail).
            Select(Function(d) If(d Is Nothing, "none", $"{d.UnitCost:0.00} {d.CostCode} {d.MetaTag}"))
    End Function

    Private Shared Function Letter(pages As Integer) As PFResult(Of AzureFileDefinition)
        Return New PFResult(Of AzureFileDefinition) With {
            .IsSuccess = True, .Value = New AzureFileDefinition("letters", $"{Guid.NewGuid()}.pdf") With {.PageCount = pages}}
    End Function

End Class
