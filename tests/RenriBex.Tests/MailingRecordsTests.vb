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
        Dim audit As New SendMail
        Dim groupId = Guid.NewGuid()
        Dim sendId = Guid.NewGuid()
        Const Source = SendMail.SendMailSource.RentManagerTenant

        audit.BeginSendMailGroup(groupId, SqlConnection, requestJson)
        audit.BeginSendMailProcess(groupId, sendId, SqlConnection, client.UserID, client.ClientID, -1, 3, Application.MailFuze, Source, requestJson)

        Assert.Contains(sendId, audit.GetPendingSendMail(SqlConnection, Application.MailFuze, Source, SendMail.SendMailStep.Start))
        Assert.DoesNotContain(sendId, audit.GetPendingSendMail(SqlConnection, Application.MailFuze, Source, SendMail.SendMailStep.Start))

        Await audit.AddSendMailProcessDetails(SqlConnection, sendId, Source, SendMail.SendMailStep.Validation, "Validate", requestJson, "{}", True)
        audit.SpoolSendMailItem(SqlConnection, sendId)
        Dim item = audit.GetSpooledSendMailItem(SqlConnection, sendId)
        Assert.Equal((Source, client.ClientID, 1, False), (item.Source, item.ClientID, item.CurrentStepNumber, item.IsComplete))
        Assert.Equal("Validation", audit.GetSendMailCurrentStep(SqlConnection, sendId))
        Dim resumed = audit.ResumeSendMailProcessAtStep(Of SendMailRentManagerTenantRequest)(SqlConnection, sendId, Source, SendMail.SendMailStep.Validation, Camel)
        Assert.Equal(request.Recipients.Select(Function(r) r.RecipientID), resumed.Recipients.Select(Function(r) r.RecipientID))

        Dim results As New PFResult(Of IList(Of SendMailResult(Of RentManagerTenantRecipient))) With {
            .IsSuccess = True,
            .Value = request.Recipients.Select(Function(r) New SendMailResult(Of RentManagerTenantRecipient) With {
                .IsSuccess = True, .Recipient = r, .MailResponse = New Mail.MailResponse With {.Status = Mail.MailResponse.MailResponseStatus.Success, .JobID = 4242}}).ToList()}
        Await audit.EndSendMailProcess(SqlConnection, item, results, True, True, 3, 0, Application.MailFuze, Source, "Failed")

        Dim stored = audit.GetSendMailResults(Of RentManagerTenantRecipient)(SqlConnection, sendId, Camel)
        Assert.Equal(3, stored.Value.Count)
        Assert.All(stored.Value, Sub(r) Assert.Equal(4242, r.MailResponse.JobID))
        Assert.DoesNotContain(sendId, audit.GetPendingSendMail(SqlConnection, Application.MailFuze, Source, SendMail.SendMailStep.Validation))

        Dim listing = audit.GetSendMailListing(SqlConnection, Application.MailFuze, Date.UtcNow.Date.AddDays(-1), Date.UtcNow.Date, client.UserID, client.ClientID)
        Dim row = listing.Rows.Cast(Of DataRow).Single()
        Assert.Equal(sendId, CType(row("SendMailID"), Guid))
        Assert.Equal((client.Company, "Complete", 3, "A-1, B-2", "Late Rent Notice"),
                     (CStr(row("CompanyName")), CStr(row("Status")), CInt(row("MailingSuccessCount")), CStr(row("CostCodes")), CStr(row("LetterTemplate"))))
    End Function

    ' Click2Mail job records are saved one at a time and as a queue (a job already saved is not
    ' saved twice) over SQL, and one over DbBridge; reading them back over either gives the same
    ' recipients and the send each job belongs to.
    <Fact>
    Public Sub JobRecordsAreSavedAndReadOverSqlAndDbBridge()
        Dim client = NewClient()
        Dim sendId = Guid.NewGuid()
        Const Source = SendMail.SendMailSource.RentManagerTenant
        Dim audit As New SendMail
        audit.BeginSendMailGroup(Guid.NewGuid(), SqlConnection, "{}")
        audit.BeginSendMailProcess(Guid.NewGuid(), sendId, SqlConnection, client.UserID, client.ClientID, 12, 3, Application.MailFuze, Source, "{}")
        Dim bridge As New DbBridgeConnectionParams With {.BridgeURL = HostsUrl & "/dbbridge/", .ClientID = 1, .APIToken = "dbbridge-test-token"}
        Dim jobs = {Ids.Next(10000000, 99999999), Ids.Next(10000000, 99999999), Ids.Next(10000000, 99999999)}
        Dim recipients = {Guid.NewGuid(), Guid.NewGuid(), Guid.NewGuid()}
        Dim helper As New C2MJobHelper

        helper.SaveJob(SqlConnection, jobs(0), recipients(0), "501", Application.MailFuze, Source, sendId, client.UserID, client.ClientID)
        Dim queue As New C2MJobHelper.SaveJobsQueue(SqlConnection, Application.MailFuze, Source, sendId, client.UserID, client.ClientID)
        queue.QueueJob(jobs(1), recipients(1), "502")
        queue.QueueJob(jobs(0), recipients(0), "501")
        Assert.True(queue.Run())
        helper.SaveJob(bridge, jobs(2), recipients(2), Nothing, Application.MailFuze, Source, sendId, client.UserID, client.ClientID)

        For Each table In {helper.GetRecipientsForJobs(SqlConnection, jobs), helper.GetRecipientsForJobs(bridge, jobs)}
            Dim rows = table.Rows.Cast(Of DataRow).OrderBy(Function(r) Array.IndexOf(jobs, CInt(r("C2MJobID")))).ToList()
            Assert.Equal(recipients, rows.Select(Function(r) CType(r("RecipientID"), Guid)))
            Assert.Equal({"501", "502", Nothing}, rows.Select(Function(r) If(IsDBNull(r("ExternalRecipientID")), Nothing, CStr(r("ExternalRecipientID")))))
            Assert.All(rows, Sub(r) Assert.Equal("RentManagerTenant", CStr(r("SourceKey"))))
        Next
        Dim info = helper.GetJobsSendMailInfo(bridge, {jobs(1)}).Rows.Cast(Of DataRow).Single()
        Assert.Equal((sendId, 12), (CType(info("ID"), Guid), CInt(info("LocationID"))))
        Assert.Equal(3, helper.GetJobsSendMailInfo(SqlConnection, jobs).Rows.Count)
    End Sub

End Class
