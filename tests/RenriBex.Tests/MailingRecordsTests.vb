Imports Alvinex.Core.Common
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization

' The mailing records the service keeps in its own database (the SQL Server stand-in): the send
' audit trail and work queue, Click2Mail job records, mailing transactions and the look-up lists.
Public Class MailingRecordsTests

    Private Shared ReadOnly Camel As New JsonSerializerSettings With {.ContractResolver = New CamelCasePropertyNamesContractResolver()}
    Private Shared ReadOnly Ids As New Random()

    ''' <summary>A client with its company and a signed-in user, as the listings join them.</summary>
    Private Shared Function NewClient() As (ClientID As Integer, UserID As String, Company As String)
        Dim clientId = Ids.Next(100000, 999999)
        Dim userId = Guid.NewGuid().ToString()
        Dim company = $"Harbor PM {clientId}"
        Dim sql As New SQLServerHelper
        sql.ExecuteSQLStatement(SqlConnection, $"Insert Into Company (CompanyID, CompanyName) Values ({clientId}, '{company}');
Insert Into Client (ClientID, CompanyID) Values ({clientId}, {clientId});
Insert Into [security].[AspNetUsers] (Id, UserName, Email) Values ('{userId}', 'pm{clientId}', 'pm{clientId}@example.test');")
        Return (clientId, userId, company)
    End Function

    Private Shared Function TenantRequest(ParamArray costCodes As String()) As SendMailRentManagerTenantRequest
        Dim request As New SendMailRentManagerTenantRequest With {
            .DocumentClassText = "Letter 8.5 x 11", .MailClassText = "First Class", .LetterTemplateText = "Late Rent Notice",
            .Recipients = costCodes.Select(Function(c, i) New RentManagerTenantRecipient With {
                .TenantID = 500 + i, .FirstName = "Tenant", .LastName = c, .Street = $"{i + 1} Main St", .City = "Portland",
                .State = "OR", .Zip = "97201", .CostCode = c}).ToList()}
        Return request
    End Function

    ' A send is begun in its group, claimed once from the work queue at its first step, moved on by
    ' a detail row, kept spooled, read back at its step and resumed with its request, ended with its
    ' results, and listed for its client and user with the recipients' cost codes.
    <Fact>
    Public Async Function SendIsTrackedFromBeginToListing() As Task
        Dim client = NewClient()
        Dim request = TenantRequest("B-2", "A-1", "B-2")
        Dim requestJson = JsonConvert.SerializeObject(request, Camel)
        Dim sendMail As New SendMail
        Dim groupId = Guid.NewGuid()
        Dim sendId = Guid.NewGuid()
        Const Source = SendMail.SendMailSource.RentManagerTenant

        sendMail.BeginSendMailGroup(groupId, SqlConnection, requestJson)
        sendMail.BeginSendMailProcess(groupId, sendId, SqlConnection, client.UserID, client.ClientID, -1, 3, Application.MailFuze, Source, requestJson)

        Assert.Contains(sendId, sendMail.GetPendingSendMail(SqlConnection, Application.MailFuze, Source, SendMail.SendMailStep.Start))
        Assert.DoesNotContain(sendId, sendMail.GetPendingSendMail(SqlConnection, Application.MailFuze, Source, SendMail.SendMailStep.Start))

        Await sendMail.AddSendMailProcessDetails(SqlConnection, sendId, Source, SendMail.SendMailStep.Validation, "Validate", requestJson, "{}", True)
        sendMail.SpoolSendMailItem(SqlConnection, sendId)
        Dim item = sendMail.GetSpooledSendMailItem(SqlConnection, sendId)
        Assert.Equal((Source, client.ClientID, 1, False), (item.Source, item.ClientID, item.CurrentStepNumber, item.IsComplete))
        Assert.Equal("Validation", sendMail.GetSendMailCurrentStep(SqlConnection, sendId))
        Dim resumed = sendMail.ResumeSendMailProcessAtStep(Of SendMailRentManagerTenantRequest)(SqlConnection, sendId, Source, SendMail.SendMailStep.Validation, Camel)
        Assert.Equal(request.Recipients.Select(Function(r) r.RecipientID), resumed.Recipients.Select(Function(r) r.RecipientID))

        Dim results As New PFResult(Of IList(Of SendMailResult(Of RentManagerTenantRecipient))) With {
            .IsSuccess = True,
            .Value = request.Recipients.Select(Function(r) New SendMailResult(Of RentManagerTenantRecipient) With {
                .IsSuccess = True, .Recipient = r, .MailResponse = New Mail.MailResponse With {.Status = Mail.MailResponse.MailResponseStatus.Success, .JobID = 4242}}).ToList()}
        Await sendMail.EndSendMailProcess(SqlConnection, item, results, True, True, 3, 0, Application.MailFuze, Source, "Failed")

        Dim stored = sendMail.GetSendMailResults(Of RentManagerTenantRecipient)(SqlConnection, sendId, Camel)
        Assert.Equal(3, stored.Value.Count)
        Assert.All(stored.Value, Sub(r) Assert.Equal(4242, r.MailResponse.JobID))
        Assert.DoesNotContain(sendId, sendMail.GetPendingSendMail(SqlConnection, Application.MailFuze, Source, SendMail.SendMailStep.Validation))

        Dim listing = sendMail.GetSendMailListing(SqlConnection, Application.MailFuze, Date.UtcNow.Date.AddDays(-1), Date.UtcNow.Date, client.UserID, client.ClientID)
        Dim row = listing.Rows.Cast(Of DataRow).Single()
        Assert.Equal(sendId, CType(row("SendMailID"), Guid))
        Assert.Equal((client.Company, "Complete", 3, "A-1, B-2", "Late Rent Notice"),
                     (CStr(row("CompanyName")), CStr(row("Status")), CInt(row("MailingSuccessCount")), CStr(row("CostCodes")), CStr(row("LetterTemplate"))))
    End Function

End Class
