' Tests the mailing record classes against the database at SqlConnectionString: the send audit
' trail from begin through listing, mail-house job records saved and read over SQL and over a
' DbBridge endpoint, the billing transactions of a send, and the option look-up lists filtered by
' document class. Each test seeds its own client, class or job rows with random integer IDs and
' fresh GUIDs, then picks only those rows out of listings that may also hold other data. Requests
' go into the audit as camel-case JSON, and the same settings are handed back when a request or
' its results are read out.
Imports Alvinex.Core.Common
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization

' The mailing records the service keeps in its own database (the SQL Server stand-in): the send
' audit trail and work queue, Click2Mail job records, mailing transactions and the look-up lists.
Public Class MailingRecordsTests

    ''' <summary>
    ''' Shared serializer settings: the request is written with them, and the same object is passed
    ''' to ResumeSendMailProcessAtStep and GetSendMailResults, so writing and reading use one naming
    ''' scheme.
    ''' </summary>
    Private Shared ReadOnly Camel As New JsonSerializerSettings With {.ContractResolver = New CamelCasePropertyNamesContractResolver()}
    ''' <summary>
    ''' One shared generator supplies client, job and document class IDs, so each run is unlikely to
    ''' collide with rows left in the same database by earlier runs.
    ''' </summary>
    Private Shared ReadOnly Ids As New Random()

    ''' <summary>A client with its company and a signed-in user, as the listings join them.</summary>
    Private Shared Function NewClient() As (ClientID As Integer, UserID As String, Company As String)
        ' Next's upper bound is exclusive, so the ID runs from 100000 to 999998. The same number
        ' serves as ClientID and CompanyID and is built into the company name, user name and
        ' email, so later assertions can predict them.
        Dim clientId = Ids.Next(100000, 999999)
        Dim userId = Guid.NewGuid().ToString()
        Dim company = $"Harbor PM {clientId}"
        Dim sql As New SQLServerHelper
        ' One batch inserts the company, a client pointing at it, and an identity user. The send
        ' listing takes CompanyName from these rows, and the job listing takes SubmittedBy, here
        ' the user's email.
        sql.ExecuteSQLStatement(SqlConnectionString, $"Insert Into Company (CompanyID, CompanyName) Values ({clientId}, '{company}');
Insert Into Client (ClientID, CompanyID) Values ({clientId}, {clientId});
Insert Into [security].[AspNetUsers] (Id, UserName, Email) Values ('{userId}', 'pm{clientId}', 'pm{clientId}@example.test');")
        Return (clientId, userId, company)
    End Function

    ''' <summary>
    ''' Builds one tenant recipient for each cost code, in the order given, with duplicates kept.
    ''' For ("B-2", "A-1", "B-2"), the tenants are 500, 501 and 502, at 1, 2 and 3 Main St. The
    ''' template text is what the send listing later reports as LetterTemplate.
    ''' </summary>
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
    ' results, and listed for its client and user with the recipients' cost codes; its Click2Mail
    ' jobs are listed with the cost code of their recipient.
    <Fact>
    Public Async Function SendIsTrackedFromBeginToListing() As Task
        Dim client = NewClient()
        ' Three recipients and two distinct codes, given out of order, so the listing's CostCodes
        ' column shows whether codes are deduplicated and sorted.
        Dim request = TenantRequest("B-2", "A-1", "B-2")
        Dim requestJson = JsonConvert.SerializeObject(request, Camel)
        Dim audit As New SendMail
        Dim groupId = Guid.NewGuid()
        Dim sendId = Guid.NewGuid()
        Const Source = SendMail.SendMailSource.RentManagerTenant

        audit.BeginSendMailGroup(groupId, SqlConnectionString, requestJson)
        ' The -1 goes into the argument that the job-records test reads back as LocationID.
        audit.BeginSendMailProcess(groupId, sendId, SqlConnectionString, client.UserID, client.ClientID, -1, 3, Application.MailFuze, Source, requestJson)

        ' The first read at Start returns the new send and the second no longer does, so one read
        ' from the queue claims a pending send.
        Assert.Contains(sendId, audit.GetPendingSendMail(SqlConnectionString, Application.MailFuze, Source, SendMail.SendMailStep.Start))
        Assert.DoesNotContain(sendId, audit.GetPendingSendMail(SqlConnectionString, Application.MailFuze, Source, SendMail.SendMailStep.Start))

        ' This detail row is what moves the send to Validation. After it, the spooled item reports
        ' step number 1 and GetSendMailCurrentStep reports "Validation".
        Await audit.AddSendMailProcessDetails(SqlConnectionString, sendId, Source, SendMail.SendMailStep.Validation, "Validate", requestJson, "{}", True)
        audit.SpoolSendMailItem(SqlConnectionString, sendId)
        ' The spooled item is kept because EndSendMailProcess takes it rather than the send ID.
        Dim item = audit.GetSpooledSendMailItem(SqlConnectionString, sendId)
        Assert.Equal((Source, client.ClientID, 1, False), (item.Source, item.ClientID, item.CurrentStepNumber, item.IsComplete))
        Assert.Equal("Validation", audit.GetSendMailCurrentStep(SqlConnectionString, sendId))
        ' The resumed request must carry the same recipient IDs in the same order, which shows it
        ' was read from the stored JSON.
        Dim resumed = audit.ResumeSendMailProcessAtStep(Of SendMailRentManagerTenantRequest)(SqlConnectionString, sendId, Source, SendMail.SendMailStep.Validation, Camel)
        Assert.Equal(request.Recipients.Select(Function(r) r.RecipientID), resumed.Recipients.Select(Function(r) r.RecipientID))

        ' All three recipients succeed under one job ID, 4242, so the stored results can be
        ' checked with a single value.
        Dim results As New PFResult(Of IList(Of SendMailResult(Of RentManagerTenantRecipient))) With {
            .IsSuccess = True,
            .Value = request.Recipients.Select(Function(r) New SendMailResult(Of RentManagerTenantRecipient) With {
                .IsSuccess = True, .Recipient = r, .MailResponse = New Mail.MailResponse With {.Status = Mail.MailResponse.MailResponseStatus.Success, .JobID = 4242}}).ToList()}
        ' The 3 here comes back as MailingSuccessCount in the listing.
        Await audit.EndSendMailProcess(SqlConnectionString, item, results, True, True, 3, 0, Application.MailFuze, Source, "Failed")

        Dim stored = audit.GetSendMailResults(Of RentManagerTenantRecipient)(SqlConnectionString, sendId, Camel)
        Assert.Equal(3, stored.Value.Count)
        Assert.All(stored.Value, Sub(r) Assert.Equal(4242, r.MailResponse.JobID))
        ' Once the send has ended, it no longer shows as pending at the Validation step.
        Assert.DoesNotContain(sendId, audit.GetPendingSendMail(SqlConnectionString, Application.MailFuze, Source, SendMail.SendMailStep.Validation))

        ' The window runs from yesterday through today in UTC, so a send begun moments ago falls
        ' inside it. The client is new, so exactly one row is expected.
        Dim listing = audit.GetSendMailListing(SqlConnectionString, Application.MailFuze, Date.UtcNow.Date.AddDays(-1), Date.UtcNow.Date, client.UserID, client.ClientID)
        Dim row = listing.Rows.Cast(Of DataRow).Single()
        Assert.Equal(sendId, CType(row("SendMailID"), Guid))
        ' CostCodes folds B-2, A-1, B-2 into "A-1, B-2": each code once, in sorted order. Status
        ' reads "Complete" after the end call.
        Assert.Equal((client.Company, "Complete", 3, "A-1, B-2", "Late Rent Notice"),
                     (CStr(row("CompanyName")), CStr(row("Status")), CInt(row("MailingSuccessCount")), CStr(row("CostCodes")), CStr(row("LetterTemplate"))))

        Dim jobId = Ids.Next(10000000, 99999999)
        ' The job is saved for recipient index 1, whose code is A-1. The job listing then reports
        ' that recipient's cost code, and the email of the user from NewClient as SubmittedBy.
        Call New C2MJobHelper().SaveJob(SqlConnectionString, jobId, request.Recipients(1).RecipientID, "501", Application.MailFuze, Source, sendId, client.UserID, client.ClientID)
        ' Other jobs may exist for today, so the row is picked out by this test's job ID. The
        ' final -1 is passed as in the begin call.
        Dim job = audit.GetSendMailJobListing(SqlConnectionString, Application.MailFuze, Date.UtcNow.Date, Date.UtcNow.Date, client.ClientID, -1).Rows.Cast(Of DataRow).Single(Function(r) CInt(r("C2MJobID")) = jobId)
        Assert.Equal(("A-1", $"pm{client.ClientID}@example.test"), (CStr(job("CostCode")), CStr(job("SubmittedBy"))))
    End Function

    ' Click2Mail job records are saved one at a time and as a queue (a job already saved is not
    ' saved twice) over SQL, and one over DbBridge; reading them back over either gives the same
    ' recipients and the send each job belongs to.
    <Fact>
    Public Sub JobRecordsAreSavedAndReadOverSqlAndDbBridge()
        Dim client = NewClient()
        Dim sendId = Guid.NewGuid()
        Const Source = SendMail.SendMailSource.RentManagerOwner
        Dim audit As New SendMail
        audit.BeginSendMailGroup(Guid.NewGuid(), SqlConnectionString, "{}")
        ' The 12 is the value GetJobsSendMailInfo later returns as LocationID.
        audit.BeginSendMailProcess(Guid.NewGuid(), sendId, SqlConnectionString, client.UserID, client.ClientID, 12, 3, Application.MailFuze, Source, "{}")
        ' HostsBaseUrl comes from the shared host settings, so DbBridge calls reach the test
        ' host's /dbbridge/ path.
        Dim bridge As New DbBridgeConnectionParams With {.BridgeURL = HostsBaseUrl & "/dbbridge/", .ClientID = 1, .APIToken = "dbbridge-test-token"}
        ' Jobs and recipients pair up by index: job i belongs to recipient i.
        Dim jobs = {Ids.Next(10000000, 99999999), Ids.Next(10000000, 99999999), Ids.Next(10000000, 99999999)}
        Dim recipients = {Guid.NewGuid(), Guid.NewGuid(), Guid.NewGuid()}
        Dim helper As New C2MJobHelper

        helper.SaveJob(SqlConnectionString, jobs(0), recipients(0), "501", Application.MailFuze, Source, sendId, client.UserID, client.ClientID)
        ' The queue takes the send, user and client context once, and each QueueJob call adds only
        ' the job, recipient and external ID.
        Dim queue As New C2MJobHelper.SaveJobsQueue(SqlConnectionString, Application.MailFuze, Source, sendId, client.UserID, client.ClientID)
        queue.QueueJob(jobs(1), recipients(1), "502")
        ' The job saved directly above is queued again. Run still returns True, and the read-back
        ' below still finds exactly three rows.
        queue.QueueJob(jobs(0), recipients(0), "501")
        Assert.True(queue.Run())
        ' A Nothing external ID is stored as NULL, which the loop maps back to Nothing.
        helper.SaveJob(bridge, jobs(2), recipients(2), Nothing, Application.MailFuze, Source, sendId, client.UserID, client.ClientID)

        ' Both transports are checked with the same assertions, so SQL and DbBridge must return
        ' identical data.
        For Each table In {helper.GetRecipientsForJobs(SqlConnectionString, jobs), helper.GetRecipientsForJobs(bridge, jobs)}
            ' Rows are sorted by their job's position in jobs, so comparisons go index by index
            ' whatever order the query returns.
            Dim rows = table.Rows.Cast(Of DataRow).OrderBy(Function(r) Array.IndexOf(jobs, CInt(r("C2MJobID")))).ToList()
            Assert.Equal(recipients, rows.Select(Function(r) CType(r("RecipientID"), Guid)))
            Assert.Equal({"501", "502", Nothing}, rows.Select(Function(r) If(IsDBNull(r("ExternalRecipientID")), Nothing, CStr(r("ExternalRecipientID")))))
            ' SourceKey holds the enum member's name.
            Assert.All(rows, Sub(r) Assert.Equal("RentManagerOwner", CStr(r("SourceKey"))))
        Next
        Dim info = helper.GetJobsSendMailInfo(bridge, {jobs(1)}).Rows.Cast(Of DataRow).Single()
        Assert.Equal((sendId, 12), (CType(info("ID"), Guid), CInt(info("LocationID"))))
        ' Three jobs of one send give three rows, one for each job.
        Assert.Equal(3, helper.GetJobsSendMailInfo(SqlConnectionString, jobs).Rows.Count)
    End Sub

    ' A send's transactions: a tenant charge recorded alone and as a queue, the client's invoice with
    ' its lines matched to their jobs (by MetaTag, or by the "(REF#job)" of the comment when it has
    ' none), and the bill that references that invoice with its own lines.
    <Fact>
    Public Sub ChargesInvoicesAndBillsOfASendAreRecorded()
        Dim sendId = Guid.NewGuid()
        Dim jobs = {Ids.Next(10000000, 99999999), Ids.Next(10000000, 99999999)}
        Dim today = Date.Today
        Dim transactions As New SendMailTransaction
        ' Two transactions of different types under one send. The returned IDs are the
        ' SendMailTransactionID keys that the charge, invoice and bill queues attach to.
        Dim chargeTx = transactions.CreateTransaction(SqlConnectionString, SendMailTransaction.SendMailTransactionType.RentManagerChargeTenant, sendId)
        Dim clientTx = transactions.CreateTransaction(SqlConnectionString, SendMailTransaction.SendMailTransactionType.RentManagerInvoiceAlvinexClient, sendId)

        ' Amount 12.5 and unit 14 are read back below as (12.5, "14").
        transactions.CreateCharge(SqlConnectionString, chargeTx, jobs(0), 9001, 77, "Customer", 3, 14, 12.5D, "Mailing fee")
        Dim charges As New SendMailTransaction.SaveChargeQueue(SqlConnectionString, chargeTx)
        ' UnitID -1 reads back as an empty string, not "-1". The comment contains an apostrophe,
        ' and Run must still succeed.
        charges.QueueCharge(New Charge With {.ChargeID = 9002, .AccountID = 78, .AccountType = "Customer", .PropertyID = 3, .UnitID = -1,
                                             .Amount = 4.75D, .Comment = "O'Brien mailing", .TransactionDate = today}, Guid.NewGuid(), jobs(1))
        Assert.True(charges.Run())

        ' The invoice row's key is chosen here. It is passed to the bill so the bill row can be
        ' found by SendMailTransactionInvoiceID.
        Dim invoiceRowId = Guid.NewGuid()
        Dim invoices As New SendMailTransaction.SaveInvoiceQueue(SqlConnectionString, clientTx)
        ' Detail 1 names its job in MetaTag. Detail 2 has no MetaTag, so its job is taken from the
        ' comment's "(REF#n)". For example, a comment ending "(REF#12345678)" maps to job
        ' 12345678. Read back in InvoiceDetailID order, the details give jobs(0) then jobs(1).
        invoices.QueueInvoice(New Invoice With {
            .InvoiceID = 31, .PropertyID = 1, .AccountID = 7101, .Comment = "2 Mailings", .InvoiceDate = today, .DueDate = today, .TermID = -1,
            .SubTotal = 3.04D, .TotalAmount = 3.04D, .InvoiceDetails = New List(Of InvoiceDetail) From {
                New InvoiceDetail With {.InvoiceDetailID = 1, .Comment = "Mailing: Ann Lee", .MetaTag = jobs(0).ToString(), .Quantity = 1, .UnitCost = 1.52D, .ChargeTypeID = 5},
                New InvoiceDetail With {.InvoiceDetailID = 2, .Comment = $"Mailing: Bo Kim; (REF#{jobs(1)})", .Quantity = 1, .UnitCost = 1.52D, .ChargeTypeID = 5}}},
            invoiceRowId)
        Assert.True(invoices.Run())

        Dim bills As New SendMailTransaction.SaveBillQueue(SqlConnectionString, clientTx)
        ' Reference "31" is the invoice's ID. Each job gets a bill line, with BillDetailID being
        ' the job's last three digits (12345678 gives 678). The last two arguments are the bill
        ' row's key and the invoice row it belongs to.
        bills.QueueBill(New Bill With {
            .ID = 41, .AccountID = 12, .AccountType = "Vendor", .Amount = 3.04D, .Comment = "2 Mailings", .Reference = "31",
            .DefaultBankOption = "Default", .PayMethod = "Check", .TermID = -1, .DueDate = today, .PostDate = today, .TransactionDate = today,
            .BillDetails = jobs.Select(Function(j) New BillDetail With {.BillDetailID = j Mod 1000, .Amount = 1.52D, .GLAccountID = 60, .Is1099 = True,
                                                                         .PropertyID = 3, .UnitID = -1, .MetaTag = j.ToString()}).ToList()},
            Guid.NewGuid(), invoiceRowId)
        Assert.True(bills.Run())

        Dim sql As New SQLServerHelper
        Dim rows = Function(query As String) sql.GetDataTable(SqlConnectionString, query).Rows.Cast(Of DataRow).ToList()
        ' Ordering by type ID puts the charge type before the invoice type.
        Assert.Equal({"RentManagerChargeTenant", "RentManagerInvoiceAlvinexClient"},
                     rows($"Select TT.[Key] From SendMailTransaction T Inner Join SendMailTransactionType TT On T.SendMailTransactionTypeID = TT.ID Where T.SendMailID = '{sendId}' Order By TT.ID").Select(Function(r) CStr(r(0))))
        Assert.Equal({(jobs(0), 12.5D, "14"), (jobs(1), 4.75D, "")},
                     rows($"Select C2MJobID, Amount, UnitID From SendMailTransactionCharge Where SendMailTransactionID = '{chargeTx}'").
                         Select(Function(r) (CInt(r(0)), CDec(r(1)), r(2).ToString())).OrderBy(Function(c) Array.IndexOf(jobs, c.Item1)))
        Assert.Equal(jobs, rows($"Select C2MJobID From SendMailTransactionInvoiceDetail Where SendMailTransactionInvoiceID = '{invoiceRowId}' Order By InvoiceDetailID").Select(Function(r) CInt(r(0))))
        ' BillID is the bill's own ID, 41, while Reference holds the invoice ID.
        Dim bill = rows($"Select ID, Reference, DefaultBankOption, BillID From SendMailTransactionBill Where SendMailTransactionInvoiceID = '{invoiceRowId}'").Single()
        Assert.Equal(("31", "Default", 41), (CStr(bill("Reference")), CStr(bill("DefaultBankOption")), CInt(bill("BillID"))))
        ' Only lines flagged Is1099 are selected. Both lines carry the flag, so both jobs come
        ' back, compared as sorted sets.
        Assert.Equal(jobs.OrderBy(Function(j) j), rows($"Select C2MJobID, Is1099 From SendMailTransactionBillDetail Where SendMailTransactionBillID = '{bill("ID")}' And Is1099 = 1").Select(Function(r) CInt(r(0))).OrderBy(Function(j) j))
    End Sub

    ' The look-up lists: each list reads its table, and the lists for a document class only the
    ' options the class links (here a class the test adds, linked to one option of each list).
    <Fact>
    Public Sub LookUpListsOfferWhatTheDocumentClassLinks()
        Dim classId = Ids.Next(1000, 999999)
        Dim className = $"Booklet {classId}"
        Dim sql As New SQLServerHelper
        ' The class is 11 long and 8.5 wide, with margin 0.30 and confirmation margin 0.15. It
        ' links exactly one option in each list: layout 2, production time 1, envelope 2 (primary,
        ' 10 sheets), color 2, paper 2 (primary), print option 1, mail class 3 and enclosure 1.
        ' These IDs must already exist in the look-up tables under the names expected below.
        sql.ExecuteSQLStatement(SqlConnectionString, $"Insert Into C2MDocumentClass (C2MDocumentClassID, C2MDocumentClassName, C2MDocumentClassDescription, DocumentLength, DocumentWidth, AlvinexMargin, HasConfirmationOfMailing, ConfirmationOfMailingAlvinexMargin, IsActive)
    Values ({classId}, '{className}', 'Booklet', 11.00, 8.50, 0.30, 1, 0.15, 1);
Insert Into C2MDocumentClassLayout (C2MDocumentClassID, C2MLayoutID) Values ({classId}, 2);
Insert Into C2MDocumentClassProductionTime (C2MDocumentClassID, C2MProductionTimeID) Values ({classId}, 1);
Insert Into C2MDocumentClassEnvelope (C2MDocumentClassID, C2MEnvelopeID, IsPrimary, MaxNumberOfSheets) Values ({classId}, 2, 1, 10);
Insert Into C2MDocumentClassColor (C2MDocumentClassID, C2MColorID) Values ({classId}, 2);
Insert Into C2MDocumentClassPaperType (C2MDocumentClassID, C2MPaperTypeID, IsPrimary) Values ({classId}, 2, 1);
Insert Into C2MDocumentClassPrintOption (C2MDocumentClassID, C2MPrintOptionID) Values ({classId}, 1);
Insert Into C2MDocumentClassMailClass (C2MDocumentClassID, C2MMailClassID) Values ({classId}, 3);
Insert Into C2MDocumentClassEnclosure (C2MDocumentClassID, C2MEnclosureID) Values ({classId}, 1);")
        Dim names = Function(table As DataTable, column As String) table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(column))).ToList()

        Dim classes As New C2MDocumentClass
        Assert.Contains(className, names(classes.GetDocumentClasses(SqlConnectionString), "C2MDocumentClassName"))
        Dim byName = classes.GetDocumentClassFromName(SqlConnectionString, className).Rows.Cast(Of DataRow).Single()
        Assert.Equal((classId, 0.3D), (CInt(byName("C2MDocumentClassID")), CDec(byName("AlvinexMargin"))))
        Assert.Equal(0.15D, CDec(classes.GetDocumentClass(SqlConnectionString, classId).Rows(0)("ConfirmationOfMailingAlvinexMargin")))
        Dim size = classes.GetDocumentClassDimensions(SqlConnectionString, classId)
        ' The width comes from DocumentWidth (8.5), and the height from DocumentLength (11).
        Assert.Equal((8.5F, 11.0F), (size.DocumentWidth, size.DocumentHeight))

        ' Each entry holds the full list, the class's list, the name column, and the name the
        ' seeded link points to.
        Dim lists As (All As DataTable, ForClass As DataTable, Column As String, Linked As String)() = {
            (New C2MLayout().GetLayouts(SqlConnectionString), New C2MLayout().GetLayoutsForDocumentClass(SqlConnectionString, classId), "C2MLayoutName", "Address on Separate Page"),
            (New C2MProductionTime().GetProductionTimes(SqlConnectionString), New C2MProductionTime().GetProductionTimesForDocumentClass(SqlConnectionString, classId), "C2MProductionTimeName", "Next Day"),
            (New C2MEnvelope().GetEnvelopes(SqlConnectionString), New C2MEnvelope().GetEnvelopesForDocumentClass(SqlConnectionString, classId), "C2MEnvelopeName", "Flat Envelope"),
            (New C2MColor().GetColors(SqlConnectionString), New C2MColor().GetColorsForDocumentClass(SqlConnectionString, classId, True), "C2MColorName", "Full Color"),
            (New C2MPaperType().GetPaperTypes(SqlConnectionString), New C2MPaperType().GetPaperTypesForDocumentClass(SqlConnectionString, classId), "C2MPaperTypeName", "White Matte"),
            (New C2MPrintOption().GetPrintOptions(SqlConnectionString), New C2MPrintOption().GetPrintOptionsForDocumentClass(SqlConnectionString, classId), "C2MPrintOptionName", "Printing both sides"),
            (New C2MMailClass().GetMailClasses(SqlConnectionString), New C2MMailClass().GetMailClassesForDocumentClass(SqlConnectionString, classId), "C2MMailClassName", "First Class Certified"),
            (New C2MEnclosure().GetEnclosures(SqlConnectionString), New C2MEnclosure().GetEnclosuresForDocumentClass(SqlConnectionString, classId), "C2MEnclosureName", "#9 Single Window")}
        For Each list In lists
            Assert.Contains(list.Linked, names(list.All, list.Column))
            ' The class's list must hold the linked option and nothing else.
            Assert.Equal({list.Linked}, names(list.ForClass, list.Column))
        Next
        Assert.True(CBool(New C2MEnvelope().GetEnvelopesForDocumentClass(SqlConnectionString, classId).Rows(0)("IsPrimary")))
        ' The link row stores 10 sheets, and the duplex figure read back for envelope 2 is 20.
        Assert.Equal(20, CInt(New C2MEnvelope().GetEnvelopeMaxSheets(SqlConnectionString, classId, 2, 1).Rows(0)("MaxNumberOfSheetsDuplex")))
        ' This 0.05 margin comes from the existing enclosure data, not from the rows inserted
        ' above.
        Assert.Equal(0.05D, CDec(New C2MEnclosure().GetEnclosureForDocumentClass(SqlConnectionString, classId, 1).Rows(0)("AlvinexMargin")))
        Dim payments = New C2MPaymentType()
        Assert.Contains("Credit Card", names(payments.GetPaymentTypes(SqlConnectionString), "C2MPaymentTypeName"))
        ' Payment type 1 is named "Invoice", the name the letter request's PaymentTypeName uses.
        Assert.Equal({"Invoice"}, names(payments.GetPaymentType(SqlConnectionString, 1), "C2MPaymentTypeName"))
    End Sub

End Class
