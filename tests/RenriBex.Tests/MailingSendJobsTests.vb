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
        Dim api As New C2MSingleApi(Nothing, C2MRestUrl, C2MUser, C2MPassword)

        Dim response = api.runComplete(Recipient("Ada", "Lovelace", "12 Main St"), "MF-7101-1", ReturnAddress,
                                       "Late Rent Notice", 0, LetterRequest(), pdf, True)

        Assert.True(Mail.MailResponse.MailResponseStatus.Success = response.Status, response.ErrorMessage)
        Assert.True(response.JobID > 0 AndAlso response.AddressListID > 0)
        Assert.True(response.ProviderCost > 0D)
        Assert.False(File.Exists(pdf))
        Dim info = XDocument.Parse(New C2MJob.job().GetJobInfo(C2MRestUrl, C2MAuthInfo, response.JobID).ReturnDataAsXML)
        Assert.Equal("9", info.Descendants("jobStatus").First().Value)
    End Sub

    ' A submit the mail house refuses (here an unknown job) is reported as SubmitJobFailed and the
    ' recipient's attempt row in SendMailC2MLog is closed as failed with the reply.
    <Fact>
    Public Sub RefusedSubmitIsLoggedAsFailed()
        Dim sendMailId = Guid.NewGuid()
        Dim recipientId = Guid.NewGuid()
        SendMail.BeginSendMailC2MLog(sendMailId, recipientId, 1, SqlConnection)

        Dim response = New C2MSingleApi(Nothing, C2MRestUrl, C2MUser, C2MPassword).runPartialSubmit(
            sendMailId, recipientId, 1, SqlConnection, LetterRequest(),
            New Mail.MailResponse With {.JobID = 999999999, .AddressListID = 5, .Status = Mail.MailResponse.MailResponseStatus.CreateJobSuccess})

        Assert.Equal(Mail.MailResponse.MailResponseStatus.SubmitJobFailed, response.Status)
        Assert.Contains("999999999", response.ErrorMessage)
        Dim row = New SQLServerHelper().GetDataTable(SqlConnection,
            $"Select IsSuccess, Response, JobID From SendMailC2MLog Where SendMailID = '{sendMailId}' And RecipientID = '{recipientId}' And RetryAttempt = 1").Rows.Cast(Of DataRow).Single()
        Assert.False(CBool(row("IsSuccess")))
        Assert.Contains("not found", CStr(row("Response")))
        Assert.True(IsDBNull(row("JobID")))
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
        Dim runner As New C2MBatchRunner(C2MRestUrl, C2MUser, C2MPassword, "7101")

        Dim result = runner.Run(LetterPdf(5), recipients, LetterRequest(), "MF-7101-", New Date(2026, 3, 2, 9, 0, 0), "Lease Renewal")

        Assert.True(result.IsSuccess, result.ErrorMessage)
        Dim ranges = XDocument.Parse(result.RequestXML).Descendants("job").
            Select(Function(j) $"{j.Element("startingPage").Value}-{j.Element("endingPage").Value}")
        Assert.Equal({"1-3", "4-5"}, ranges)
        Dim status = runner.GetBatchStatus(result.BatchID)
        Assert.True(status.IsSuccess)
        Dim jobs = XDocument.Parse(status.ResponseStatusXML).Descendants("jobs").ToList()
        Assert.Equal(2, jobs.Count)
        Assert.All(jobs, Sub(j) Assert.Equal("9", j.Element("jobStatus").Value))
    End Sub

    Private Shared Function Letter(pages As Integer) As PFResult(Of AzureFileDefinition)
        Return New PFResult(Of AzureFileDefinition) With {
            .IsSuccess = True, .Value = New AzureFileDefinition("letters", $"{Guid.NewGuid()}.pdf") With {.PageCount = pages}}
    End Function

End Class
