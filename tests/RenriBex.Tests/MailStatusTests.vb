Imports System.IO
Imports Newtonsoft.Json.Linq
Imports Microsoft.Extensions.Logging.Abstractions

Public Class MailStatusTests

    Private Shared ReadOnly SentOn As New DateTime(2026, 5, 6, 10, 0, 0)

    ''' <summary>A mailed job whose letter was kept where the service keeps letters after sending.</summary>
    Private Shared Async Function MailedJob(lastName As String, Optional mailClass As String = "First Class", Optional tenantId As String = Nothing) As Task(Of (JobId As Integer, SendMailId As Guid))
        Dim letter = MakePdf(1)
        Dim jobId = SubmitC2MJob(letter, "Dana", lastName, "12 Oak St", "Springfield", "IL", "62704", mailClass)
        Dim sendMailId = RecordSendMail(jobId, 1, SentOn, tenantId)
        Dim stored = $"{SentOn:yyyy}/{SentOn:MM}/{SentOn:dd}/{Guid.NewGuid()}.pdf"
        Await SaveBlob("mailings", stored, letter)
        Await LetterPersistenceHelper.MoveToMailingStorageStructure(Blobs(), New Alvinex.Core.BlobStorage.AzureFileDefinition("mailings", stored), True, sendMailId, jobId, NullLogger.Instance)
        Return (jobId, sendMailId)
    End Function

    ' Job 16: the confirmation of mailing of each job (its page from Click2Mail's job, address list
    ' and IMB tracking) is put before the letter that was mailed, and all are merged into one preview;
    ' a job Click2Mail does not know is left out. With attaching on, the confirmation prepared in the
    ' local file storage is attached to the history of the Rent Manager tenant its job was mailed to.
    <Fact>
    Public Async Function ConfirmationOfMailingShowsEachJobsTrackingNumber() As Task
        Dim tenantId As Integer = PostRentManager("Tenants", New JObject From {{"FirstName", "Dana"}, {"LastName", "Confirm"}})("TenantID")
        Dim first = Await MailedJob("Confirm", tenantId:=tenantId.ToString())
        Dim second = Await MailedJob("Confirmed")
        Dim storage = Directory.CreateTempSubdirectory("com").FullName
        Directory.CreateDirectory(Path.Combine(storage, "preview"))
        Dim transaction = Guid.NewGuid()
        Dim request As New ConfirmationOfMailingRequest With {.AttachConfirmationOfMailing = True, .JobStatuses = {
            New JobStatusRequest With {.ID = first.JobId, .RecipientName = "Dana Confirm", .DocumentName = "Notice"},
            New JobStatusRequest With {.ID = second.JobId, .RecipientName = "Dana Confirmed"},
            New JobStatusRequest With {.ID = 77, .RecipientName = "Unknown Job"}}}

        Dim helper As New ConfirmationOfMailingHelper(Blobs(), New Alvinex.Core.BlobStorage.FileSystemBlobService(storage), transaction, True, SqlConnectionString, RentManagerRestUrl, RentManagerApiToken,
            C2MUrl, C2MAuth, request, "Failed", "Success", storage)
        Dim result = Await helper.Process(Function(location) 1)

        Assert.True(result.Item1.IsSuccess, result.Item1.Message)
        Assert.Equal({first.JobId, second.JobId}, result.Item2.Select(Function(r) r.Recipient.JobStatus.ID).Distinct().Order())
        Dim preview = File.ReadAllBytes(Path.Combine(storage, "preview", $"{transaction}.pdf"))
        Assert.Equal(4, PageCount(preview))
        Dim text = PdfText(preview)
        Assert.Contains("Confirmation of Mailing", text)
        Assert.Contains("Name: DANA CONFIRMED Address: 12 OAK ST", text)
        Assert.Contains($"IMB# {C2MTrackingNumber(first.JobId, "IMB")}", text)
        Assert.Contains($"IMB# {C2MTrackingNumber(second.JobId, "IMB")}", text)
        Dim note = Assert.Single(GetRentManager($"Tenants/{tenantId}/HistoryNotes?embeds=HistoryAttachments.File"))
        Assert.Equal("Confirmation of Mailing - Notice", note("Note").ToString())
        Assert.Equal($"COM_{transaction}#{first.JobId}.pdf", Assert.Single(note("HistoryAttachments"))("File")("Name").ToString())
    End Function

    ' Job 17: the electronic return receipts of certified jobs are fetched from Click2Mail and merged
    ' into one preview, each showing its piece's IMPB number; a job without a receipt is reported
    ' failed without stopping the others.
    <Fact>
    Public Async Function ReturnReceiptsOfCertifiedJobsAreMerged() As Task
        Dim certified = Await MailedJob("Receipt", "First Class Certified")
        Dim plain = Await MailedJob("NoReceipt")
        Dim storage = Directory.CreateTempSubdirectory("err").FullName
        Directory.CreateDirectory(Path.Combine(storage, "preview"))
        Dim transaction = Guid.NewGuid()
        Dim request As New ElectronicReturnReceiptRequest With {.JobStatuses = {
            New JobStatusRequest With {.ID = certified.JobId, .RecipientName = "Dana Receipt"},
            New JobStatusRequest With {.ID = plain.JobId, .RecipientName = "Dana NoReceipt"}}}

        Dim helper As New ElectronicReturnReceiptHelper(Blobs(), Blobs(), transaction, False, SqlConnectionString, RentManagerRestUrl, RentManagerApiToken,
            C2MUrl, C2MAuth, request, "Failed", "Success", storage)
        Dim result = helper.Process(Function(location) 1)

        Assert.True(result.Item1.IsSuccess, result.Item1.Message)
        Assert.Equal({"Success", "Failed"}, result.Item2.Select(Function(r) r.ApiResponse))
        Dim preview = File.ReadAllBytes(Path.Combine(storage, "preview", $"{transaction}.pdf"))
        Assert.Contains(C2MTrackingNumber(certified.JobId, "IMPB"), PdfText(preview))
    End Function

    ' Job 18: a prepared receipt is attached to the history of the Rent Manager tenant its job was
    ' mailed to (the job's recorded recipient and source), under the location's mailing category; a
    ' job mailed from the Address Wizard has no record to attach to.
    <Fact>
    Public Async Function ReceiptsAreAttachedToTheTenantsHistory() As Task
        Dim tenantId As Integer = PostRentManager("Tenants", New JObject From {{"FirstName", "Dana"}, {"LastName", "History"}})("TenantID")
        Dim jobs = {New Random().Next(1_000_000, 2_000_000), New Random().Next(2_000_000, 3_000_000)}
        RecordSendMail(jobs(0), 1, SentOn, tenantId.ToString())
        RecordSendMail(jobs(1), 1, SentOn, Nothing, SendMail.SendMailSource.AddressWizard)
        Dim transaction = Guid.NewGuid()
        Dim results As New Dictionary(Of Integer, ElectronicReturnReceiptResult)
        For Each jobId In jobs
            ' The receipt as the preparing step leaves it: a file named by its local path in the target storage's working area.
            Dim receipt As New Uri($"file:///mailstatus/{transaction}/ERR_{jobId}.pdf")
            Await SaveBlob("working", receipt.LocalPath, MakePdf(1))
            results.Add(jobId, New ElectronicReturnReceiptResult With {
                .JobStatus = New JobStatusRequest With {.ID = jobId, .RecipientName = "Dana History", .DocumentName = "Notice"},
                .PreparationResult = New PFResult(Of Uri) With {.IsSuccess = True, .Value = receipt},
                .AttachNotesResult = New PFResult, .MailingHistoryCategoryID = 7})
        Next

        Dim helper As New MailStatusAttachmentHelper(Of ElectronicReturnReceiptResult)(Blobs(), transaction, SqlConnectionString, RentManagerRestUrl,
            RentManagerApiToken, "Failed", "Success", "Electronic Return Receipt")
        Dim attached = Await helper.Process(results)

        Assert.Equal({(jobs(0), True), (jobs(1), False)}, attached.Select(Function(r) (r.Recipient.JobStatus.ID, r.IsSuccess)).OrderBy(Function(r) r.Item1))
        Assert.Contains("the source is the Address Wizard", attached.Single(Function(r) Not r.IsSuccess).ConclusionMessage)
        Dim notes = GetRentManager($"Tenants/{tenantId}/HistoryNotes?embeds=HistoryAttachments")
        Dim note = Assert.Single(notes)
        Assert.Equal(("Electronic Return Receipt - Notice", 7), (note("Note").ToString(), CInt(note("HistoryCategoryID"))))
        Assert.Single(note("HistoryAttachments"))
    End Function

    ' Job 19: the USPS certified mail tracking page of a certified job shows its IMPB number and the
    ' recipient as Click2Mail standardised it; a job the mail house does not know gives no page.
    <Fact>
    Public Async Function CertifiedMailTrackingShowsTheImpbNumber() As Task
        Dim job = Await MailedJob("Certified", "First Class Certified")
        Dim mail As New Mail

        Using output As New MemoryStream, unknown As New MemoryStream
            Dim result = Await mail.GenerateUspsCertifiedMailTracking(output, C2MUrl, C2MAuth, job.JobId)
            Dim missing = Await mail.GenerateUspsCertifiedMailTracking(unknown, C2MUrl, C2MAuth, 99)

            Assert.True(result.IsSuccess, result.Message)
            Dim text = PdfText(output.ToArray())
            Assert.Contains($"IMPB# {C2MTrackingNumber(job.JobId, "IMPB")}", text)
            Assert.Contains("Name: DANA CERTIFIED Address: 12 OAK ST City/State/Zip: SPRINGFIELD, IL 62704", text)
            Assert.Contains("Mail Class: First Class Certified", text)
            Assert.False(missing.IsSuccess)
        End Using
    End Function

End Class
