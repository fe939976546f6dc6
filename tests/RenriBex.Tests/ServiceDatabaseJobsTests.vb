''' <summary>
''' RenriBex's data jobs that read the service's own database (the SQL Server stand-in, stubs/SqlServer) together
''' with the Rent Manager database on MariaDB, each on rows the test inserts first.
''' </summary>
<Collection("StandIns")>
Public Class ServiceDatabaseJobsTests
    ''' <summary>
    ''' The fixture shared by the whole "StandIns" collection; every key these tests insert comes
    ''' from _s.NewId(), so rows from one test do not clash with rows from another in the same run.
    ''' </summary>
    Private ReadOnly _s As StandIns

    ''' <summary>
    ''' xUnit passes in the single StandIns instance of the collection, so all tests here share its
    ''' id counter, connection strings and HTTP client.
    ''' </summary>
    Public Sub New(standIns As StandIns)
        _s = standIns
    End Sub

    ''' <summary>A client with its company in Ohio; returns the ClientID.</summary>
    Private Function AddClient(companyName As String) As Integer
        ' The same new id becomes both the CompanyID and the ClientID, so the client and its
        ' company join on equal keys.
        Dim clientID = _s.NewId()
        ' INSERT ... SELECT takes StateID from the State row whose code is OH, so the company row
        ' is written only if such a state row exists; @p0 and @p1 bind clientID and companyName in
        ' that order.
        _s.SqlExecute("INSERT INTO Company (CompanyID, CompanyName, Street1, Street2, City, StateID, PostalCode) " &
                      "SELECT @p0, @p1, '100 Main St', 'Suite 2', 'Dayton', StateID, '45402' FROM State WHERE StateCode = 'OH'", clientID, companyName)
        _s.SqlExecute("INSERT INTO Client (ClientID, CompanyID) VALUES (@p0, @p0)", clientID)
        Return clientID
    End Function

    ' Job 22: a service user added for a client with a hashed password, found by name; the same name again is refused.
    <Fact>
    Public Sub AlvinexUserIsAddedOnceForAClient()
        Dim clientID = AddClient("Users Co")
        Dim users As New AlvinexUser()

        ' The second call keeps the client and the user name "pat" but changes the password and
        ' one flag, and it must still return -1.
        Dim added = users.AddUser(_s.Sql, clientID, "Pat", "", "O'Neil", "", "Ms", "pat@example.test", "pat", "s3cret", True, True)
        Dim again = users.AddUser(_s.Sql, clientID, "Pat", "", "O'Neil", "", "Ms", "pat@example.test", "pat", "other", False, True)
        Dim found = users.GetUserForClientAndUserName(_s.Sql, clientID, "pat")

        Assert.Equal(0, added.ReturnCode)
        Assert.Equal(-1, again.ReturnCode)
        Dim row = Assert.Single(found.Rows.Cast(Of DataRow))
        ' The successful add's ReturnDataAsInteger carries the new UserID, which must match the
        ' row found by user name.
        Assert.Equal(added.ReturnDataAsInteger, CInt(row("UserID")))
        ' The apostrophe in the last name checks that quoted text round-trips through the insert
        ' and the read.
        Assert.Equal("O'Neil", CStr(row("LastName")))
        ' The stored password must equal the SHA-256 hash of the plain password's ASCII bytes,
        ' which also shows that the refused second call did not overwrite it with "other".
        Assert.Equal(System.Security.Cryptography.SHA256.HashData(System.Text.Encoding.ASCII.GetBytes("s3cret")), CType(row("EncryptedPassword"), Byte()))
    End Sub

    ' Job 22: the modules a client has, loaded from the service's database and asked one by one.
    <Fact>
    Public Sub ClientModulesAreLoadedAndAsked()
        Dim clientID = AddClient("Modules Co")
        ' Modules 3 and 7 go to this client and module 9 to clientID + 1, so the loaded set must
        ' be filtered by client.
        _s.SqlExecute("INSERT INTO ClientModule (ClientID, ModuleID) VALUES (@p0, 3), (@p0, 7), (@p1, 9)", clientID, clientID + 1)
        Dim security As New Security()

        ' GetClientModules only returns the list, and HasModule is asked after the list is
        ' assigned to ClientModules; the test depends on that order.
        security.ClientModules = security.GetClientModules(_s.Sql, clientID)

        Assert.True(security.HasModule(7))
        ' False here shows that a neighbouring client's module does not leak into this client's
        ' set.
        Assert.False(security.HasModule(9))
    End Sub

    ' Job 23: the client's return address from its company and state; an unknown client gives none.
    <Fact>
    Public Sub ClientInfoComesFromTheClientsCompany()
        Dim clientID = AddClient("Acme Property Management")

        Dim client = New ClientInfoHelper(_s.Sql, clientID).InitializeClient()
        ' The negated new id matches no Client row, and for it InitializeClient returns Nothing
        ' instead of throwing.
        Dim unknown = New ClientInfoHelper(_s.Sql, -clientID).InitializeClient()

        Assert.Equal("Acme Property Management", client.CompanyName)
        Assert.Equal("100 Main St", client.Street1)
        ' The company row stores only StateID, so StateCode must come from the State table joined
        ' through it.
        Assert.Equal("OH", client.StateCode)
        Assert.Equal("45402", client.PostalCode)
        Assert.Null(unknown)
    End Sub

    ' Job 23: a constant takes its default for a new client location, then the value set for that location.
    <Fact>
    Public Sub ConstantIsDefaultedForALocationAndThenEdited()
        Dim clientID = AddClient("Constant Co")
        ' The numeric suffix makes the Constant row new on every run, so each Single lookup below
        ' finds exactly one match.
        Dim code = "RT" & _s.NewId().ToString()
        _s.SqlExecute("INSERT INTO Constant (ConstantCode, ConstantDescription, ConstantDefaultValue) VALUES (@p0, 'Return days', '30')", code)
        Dim system As New PFDataSystem()

        ' Location 2 of a brand-new client has no stored values yet, so this first call yields the
        ' default '30' flagged IsDefaultValue.
        Dim first = system.GetOrCreateConstantValuesForClientAndLocation(_s.Sql, clientID, 2)
        ' Polls up to 50 times, 100 ms apart after an immediate first try (about five seconds in
        ' all); Any stops at the first read where the location row is no longer the default, so
        ' the test does not assume that row exists when the first call returns.
        Dim created = Enumerable.Range(0, 50).Any(Function(i)
                                                      Threading.Thread.Sleep(If(i = 0, 0, 100))
                                                      Return Not CBool(system.GetClientLocationConstant(_s.Sql, clientID, 2, code).Rows(0)("IsDefaultValue"))
                                                  End Function)
        ' The edit happens only after the polling above, and 45 must then come back with
        ' IsDefaultValue False.
        system.EditConstantClientLocationValue(_s.Sql, clientID, 2, code, "45")
        Dim after = system.GetOrCreateConstantValuesForClientAndLocation(_s.Sql, clientID, 2).ReturnDataAsDataTable

        ' first was captured before the edit, so its row still shows the default and its flag.
        Dim defaulted = first.ReturnDataAsDataTable.AsEnumerable().Single(Function(r) CStr(r("ConstantCode")) = code)
        Assert.Equal("30", CStr(defaulted("ConstantValue")))
        Assert.True(CBool(defaulted("IsDefaultValue")))
        Assert.True(created)
        Dim row = after.AsEnumerable().Single(Function(r) CStr(r("ConstantCode")) = code)
        Assert.Equal("45", CStr(row("ConstantValue")))
        Assert.False(CBool(row("IsDefaultValue")))
    End Sub

    ' Job 23: a constant no client location has set is read as its default.
    <Fact>
    Public Sub ConstantNotSetForALocationIsReadAsItsDefault()
        Dim code = "RD" & _s.NewId().ToString()
        _s.SqlExecute("INSERT INTO Constant (ConstantCode, ConstantDescription, ConstantDefaultValue) VALUES (@p0, 'Reminder days', '14')", code)

        ' A fresh NewId is a client with no location values at all, so the single row must carry
        ' the constant's default '14'.
        Dim table = New PFDataSystem().GetClientLocationConstant(_s.Sql, _s.NewId(), 2, code)

        Dim row = Assert.Single(table.Rows.Cast(Of DataRow))
        Assert.Equal("14", CStr(row("ConstantValue")))
        Assert.True(CBool(row("IsDefaultValue")))
    End Sub

    ' Job 31: the management company's cards from the service's database, their reconciled transactions since the
    ' last billed reconcile summed from the Rent Manager database (switched lines negative), and nothing left once
    ' that reconcile is marked billed.
    <Fact>
    Public Sub CreditCardTransactionsSinceTheLastBilledReconcileAreSummedPerCard()
        Dim clientID = AddClient("Card Co")
        Dim cardID = _s.NewId(), otherCardID = _s.NewId()
        ' Both GL accounts share vendor 7, but only cardID is flagged as the company's card, so
        ' otherCardID must be left out of the id string.
        _s.SqlExecute("INSERT INTO ClientGLAccounts (ClientID, GLAccountID, VendorID, IsPropertyManagementCompanyCreditCard) VALUES (@p0, @p1, 7, 1), (@p0, @p2, 7, 0)",
                      clientID, cardID, otherCardID)
        ' CreditCardName in the result comes from this glaccounts row in the MariaDB database.
        _s.RmDbExecute("INSERT INTO glaccounts (GLAccountID, Name) VALUES (@p0, 'Company Visa')", cardID)
        Dim oldReconcile = _s.NewId(), newReconcile = _s.NewId()
        ' Both reconciles are on the card's account; oldReconcile is recorded below as already
        ' billed, so only newReconcile's activity counts.
        _s.RmDbExecute("INSERT INTO reconciles (ReconcileID, BankID) VALUES (@p0, @p2), (@p1, @p2)", oldReconcile, newReconcile, cardID)
        Dim billed = _s.NewId(), current = _s.NewId(), check = _s.NewId()
        ' billed belongs to the old reconcile and current to the new one.
        _s.RmDbExecute("INSERT INTO creditcardtransactions (CreditCardTransactionID, CreditCardID, ReconcileID) VALUES (@p0, @p2, @p3), (@p1, @p2, @p4)",
                       billed, current, cardID, oldReconcile, newReconcile)
        ' Detail amounts are 999 for the billed transaction, and 120, 120 and a switched 50 for
        ' the current one.
        _s.RmDbExecute("INSERT INTO creditcardtransactiondetails (CreditCardTransactionID, Amount, IsDebitCreditSwitched) VALUES (@p0, 999, 0), (@p1, 120, 0), (@p1, 120, 0), (@p1, 50, 1)",
                       billed, current)
        ' A check on the card account in the new reconcile adds 10, giving 120 + 120 - 50 + 10 =
        ' 200; the 999 is excluded because its reconcile is the one already billed.
        _s.RmDbExecute("INSERT INTO checks (CheckID, BankID, ReconcileID) VALUES (@p0, @p1, @p2)", check, cardID, newReconcile)
        _s.RmDbExecute("INSERT INTO checkdetails (CheckID, Amount, IsDebitCreditSwitched) VALUES (@p0, 10, 0)", check)
        Dim card As New CreditCard()
        ' Sets oldReconcile as the client's last billed reconcile before any card method runs.
        _s.SqlExecute("UPDATE Client SET LastCreditCardReconcileIDBilled = @p1 WHERE ClientID = @p0", clientID, oldReconcile)

        ' The result is a string of the flagged card ids (here only cardID), handed to the MariaDB
        ' query as is.
        Dim cardIDs = card.GetPropertyManagementCompanyCreditCardIDsAsString(_s.Sql, clientID)
        Dim lastBilled = card.GetLastCreditCardReconcileIDBilled(_s.Sql, clientID)
        ' The ids and the last billed reconcile are read from SQL Server, and the summing runs on
        ' RmDb; the result has one row per card with its name, total and LastReconcileID.
        Dim toBill = New CreditCardTransaction().GetNonProcessedReconciledTransactionsByCard(_s.RmDb, cardIDs, lastBilled)
        ' Writing LastReconcileID back as the last billed reconcile is what leaves the second
        ' query with nothing to return.
        card.SetLastCreditCardReconcileIDBilled(_s.Sql, clientID, CInt(toBill.Rows(0)("LastReconcileID")))
        ' The value is re-read from SQL Server instead of reusing toBill's, so the set-then-get
        ' round trip is also checked.
        Dim afterBilling = New CreditCardTransaction().GetNonProcessedReconciledTransactionsByCard(_s.RmDb, cardIDs, card.GetLastCreditCardReconcileIDBilled(_s.Sql, clientID))

        Assert.Equal(cardID.ToString(), cardIDs)
        Assert.Equal(oldReconcile, lastBilled)
        Dim row = Assert.Single(toBill.Rows.Cast(Of DataRow))
        Assert.Equal("Company Visa", CStr(row("CreditCardName")))
        Assert.Equal(200D, CDec(row("Amount")))
        Assert.Equal(newReconcile, CInt(row("LastReconcileID")))
        Assert.Empty(afterBilling.Rows)
    End Sub

    ' Job 32: an invoice queued for QuickBooks with its lines, listed until marked processed; one without lines is
    ' refused.
    <Fact>
    Public Sub QuickBooksInvoiceIsQueuedListedAndMarkedProcessed()
        Dim clientID = AddClient("Invoice Co")
        Dim invoice As New QBInvoice With {.ClientID = clientID, .TransactionDate = New Date(2026, 3, 1), .DueDate = New Date(2026, 3, 31),
                                           .PONumber = "PO-7", .TermID = 1, .Memo = "March mailing", .QBInvoiceTemplateID = 1,
                                           .CreateDate = New Date(2026, 3, 1), .UpdateDate = New Date(2026, 3, 1)}
        invoice.DetailLines.Add(New QBInvoiceDetail With {.ItemID = 3, .Units = 2, .Description = "Certified letters", .Rate = 8.5D})
        ' The apostrophe in the description checks that quotes survive storing the lines.
        invoice.DetailLines.Add(New QBInvoiceDetail With {.ItemID = 4, .Units = 1, .Description = "Client's postage", .Rate = 3D})

        Dim created = invoice.Create(_s.Sql)
        ' Same client but no DetailLines, so Create must refuse it with -1 and queue nothing.
        Dim empty = New QBInvoice With {.ClientID = clientID}.Create(_s.Sql)
        ' Single below relies on the refused empty invoice not being listed.
        Dim queued = invoice.GetInvoices(_s.Sql, clientID)
        ' Create's ReturnDataAsInteger is the new QBInvoiceID; it is used to fetch the lines and
        ' to mark the invoice processed.
        Dim lines = New QBInvoiceDetail().GetInvoiceDetailsForInvoice(_s.Sql, created.ReturnDataAsInteger)
        Dim processed = invoice.MarkAsProcessed(_s.Sql, created.ReturnDataAsInteger)
        Dim afterProcessing = invoice.GetInvoices(_s.Sql, clientID)

        Assert.Equal(0, created.ReturnCode)
        Assert.Equal(-1, empty.ReturnCode)
        Dim row = Assert.Single(queued.Rows.Cast(Of DataRow))
        Assert.Equal(created.ReturnDataAsInteger, CInt(row("QBInvoiceID")))
        ' Amount is units times rate summed: 2 x 8.5 = 17 plus 1 x 3 = 3, which gives 20.
        Assert.Equal(20D, CDec(row("Amount")))
        Assert.Equal("Invoice Co", CStr(row("CompanyName")))
        ' Descriptions are sorted before comparing, so the order the lines come back in does not
        ' matter.
        Assert.Equal({"Certified letters", "Client's postage"}, lines.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Description"))).OrderBy(Function(d) d).ToArray())
        Assert.Equal(0, processed.ReturnCode)
        ' Once marked processed, the invoice drops out of GetInvoices.
        Assert.Empty(afterProcessing.Rows)
    End Sub

    ' Job 35: a PopDoc job through its steps: begun, handed out once for its first step, recorded at Preflight with
    ' the payload it resumes from, its outside request noted, then ended.
    <Fact>
    Public Async Function PopDocJobMovesThroughItsSteps() As Task
        Dim clientID = AddClient("PopDoc Co")
        Dim id = Guid.NewGuid()
        Dim popDoc As New PopDoc()
        ' Each call asks for pending jobs at one step for this application and source; a job
        ' returned once is not returned by the next call for the same step.
        Dim pendingAt = Function(stepKey As PopDoc.PopDocStep) popDoc.GetPendingPopDoc(_s.Sql, Alvinex.Core.Common.Application.PopDoc, PopDoc.PopDocSource.PopDoc, stepKey)

        ' The last argument is the JSON payload stored with the job at the start.
        popDoc.BeginPopDocProcess(id, _s.Sql, "user-1", clientID, 3, Alvinex.Core.Common.Application.PopDoc, PopDoc.PopDocSource.PopDoc,
                                  PopDoc.PopDocProcessor.Infrrd, PopDoc.PopDocProcessorModel.Invoice, PopDoc.PopDocStatus.Pending, "{""File"":""invoice-1.pdf""}")
        ' Before any step is recorded, the current step reads as "Start".
        Dim firstStep = popDoc.GetPopDocCurrentStep(_s.Sql, id)
        Dim handedOut = pendingAt(PopDoc.PopDocStep.Start)
        ' The second call for the same step must no longer contain id, because the first call has
        ' already handed it out.
        Dim handedOutAgain = pendingAt(PopDoc.PopDocStep.Start)
        ' Records the Preflight step with the payload {"Pages":2}, which ResumePopDocProcessAtStep
        ' reads back later.
        Await popDoc.AddPopDocProcessDetails(_s.Sql, id, PopDoc.PopDocSource.PopDoc, PopDoc.PopDocStep.Preflight, "Preflight", "{""Pages"":2}")
        ' Resetting spooling makes the already handed-out job available again, now at Preflight.
        popDoc.ResetPopDocSpooling(_s.Sql, id)
        Dim atPreflight = False
        ' Polls up to 50 times with 100 ms pauses and stops at the first call whose result
        ' contains id.
        For i = 1 To 50
            atPreflight = pendingAt(PopDoc.PopDocStep.Preflight).Contains(id)
            If atPreflight Then Exit For
            Await Task.Delay(100)
        Next
        ' The payload stored for Preflight comes back as a JObject, so Pages must read 2.
        Dim resumed = popDoc.ResumePopDocProcessAtStep(Of Newtonsoft.Json.Linq.JObject)(_s.Sql, id, PopDoc.PopDocSource.PopDoc, PopDoc.PopDocStep.Preflight, Nothing)
        ' A successful outside request (last argument True); its id becomes the job's
        ' ExternalRequestID.
        Await popDoc.AddPopDocPendingApiEvent(_s.Sql, id, "{}", "{""id"":""ext-42""}", "ext-42", True)
        ' This snapshot is taken before ending: one recorded step gives CurrentStepNumber 1, and
        ' IsComplete is still False.
        Dim item = popDoc.GetSpooledPopDocItem(_s.Sql, id)
        ' EndPopDocProcess takes the item object itself; ended is read afresh to see the stored
        ' status and completion.
        Await popDoc.EndPopDocProcess(_s.Sql, item, PopDoc.PopDocStatus.ReadyForPublishing)
        Dim ended = popDoc.GetSpooledPopDocItem(_s.Sql, id)

        Assert.Equal("Start", firstStep)
        Assert.Contains(id, handedOut)
        Assert.DoesNotContain(id, handedOutAgain)
        Assert.True(atPreflight)
        Assert.Equal(2, CInt(resumed("Pages")))
        Assert.Equal(1, item.CurrentStepNumber)
        Assert.Equal("ext-42", item.ExternalRequestID)
        ' ExternalModelID is the lower-case text of the Invoice processor model given when the job
        ' began.
        Assert.Equal("invoice", item.ExternalModelID)
        Assert.Equal(clientID, item.ClientID)
        Assert.False(item.IsComplete)
        Assert.True(ended.IsComplete)
        Assert.Equal(PopDoc.PopDocStatus.ReadyForPublishing, ended.Status)
        ' Ending does not move the step, so the current step stays Preflight.
        Assert.Equal("Preflight", popDoc.GetPopDocCurrentStep(_s.Sql, id))
    End Function

    ' Job 35: a job whose outside request failed before any step was recorded reads as rejected at its source's
    ' first step.
    <Fact>
    Public Async Function RejectedPopDocJobWithoutStepsReadsAtItsFirstStep() As Task
        Dim id = Guid.NewGuid()
        Dim popDoc As New PopDoc()
        ' This job is begun with a different source from the previous test, so its first step is
        ' that source's.
        popDoc.BeginPopDocProcess(id, _s.Sql, "user-2", AddClient("Rejected Co"), 1, Alvinex.Core.Common.Application.PopDoc, PopDoc.PopDocSource.Infrrd,
                                  PopDoc.PopDocProcessor.Infrrd, PopDoc.PopDocProcessorModel.Invoice, PopDoc.PopDocStatus.Pending, "{}")

        ' The outside request fails (last argument False) before any step is recorded, which must
        ' leave the job Rejected at step number 0.
        Await popDoc.AddPopDocPendingApiEvent(_s.Sql, id, "{}", "{""error"":""timeout""}", "ext-9", False)
        Dim item = popDoc.GetSpooledPopDocItem(_s.Sql, id)

        Assert.Equal(PopDoc.PopDocStatus.Rejected, item.Status)
        Assert.Equal(0, item.CurrentStepNumber)
    End Function

    ' Job 35: a vendor name looked up among the client's stored vendor look-ups (not its property ones), and in
    ' Rent Manager by exact name; an empty value is not looked up.
    <Fact>
    Public Async Function VendorIsLookedUpInPopDocAndRentManager() As Task
        Dim clientID = AddClient("Lookup Co")
        ' Two look-ups share client, location 1, value and hash, and differ only in type: Property
        ' gives P-3 and Vendor gives V-17, so the answer V-17 proves that the type filter applies;
        ' ValueHash is SQL Server's SHA1 of the stored value.
        _s.SqlExecute("INSERT INTO [popdoc].[Lookup] (ID, LookupTypeID, ClientID, LocationID, ExternalEntityID, ExternalValue, Value, ValueHash, ExternalUpdatedOn) " &
                      "SELECT @p0, ID, @p2, 1, @p3, 'Acme Plumbing LLC', N'ACME PLUMBING', HASHBYTES('SHA1', N'ACME PLUMBING'), GETUTCDATE() FROM [popdoc].[LookupType] WHERE [Key] = 'Property'; " &
                      "INSERT INTO [popdoc].[Lookup] (ID, LookupTypeID, ClientID, LocationID, ExternalEntityID, ExternalValue, Value, ValueHash, ExternalUpdatedOn) " &
                      "SELECT @p1, ID, @p2, 1, @p4, 'Acme Plumbing LLC', N'ACME PLUMBING', HASHBYTES('SHA1', N'ACME PLUMBING'), GETUTCDATE() FROM [popdoc].[LookupType] WHERE [Key] = 'Vendor';",
                      _s.NewId(), _s.NewId(), clientID, "P-3", "V-17")
        ' The unique suffix makes the exact-name search in the REST service match only the vendor
        ' posted here.
        Dim vendorName = "Acme Plumbing " & _s.NewId().ToString()
        ' Post returns the saved vendor, and its VendorID is the id the lookup must report.
        Dim vendor = _s.Post("Vendors", New With {.Name = vendorName, .IsActive = True})
        ' Location 1 matches the look-up rows inserted above.
        Dim lookup As New VendorLookupService(_s.Sql, _s.RestURL, _s.Token, clientID, 1, 80)

        Dim stored = Await lookup.PopDocLookup("ACME PLUMBING")
        Dim inRentManager = Await lookup.RentManagerLookup(vendorName)
        ' The empty value gives IsSuccess False from Lookup itself, with no ids.
        Dim empty = Await lookup.Lookup("")

        Assert.True(stored.IsSuccess)
        Assert.Equal("V-17", stored.ExternalEntityID)
        Assert.True(inRentManager.IsSuccess)
        Assert.Equal(CStr(vendor("VendorID")), inRentManager.ExternalEntityID)
        Assert.False(empty.IsSuccess)
    End Function

    ' Job 35: Lookup() takes the exact PopDoc row (a full match), else the closest stored value, else the closest vendor
    ' name in Rent Manager, each with its ids; a value held nowhere is not found.
    <Fact>
    Public Async Function LookupFallsFromExactToFuzzyToRentManager() As Task
        Dim clientID = AddClient("Lookup Steps Co")
        ' The single stored Vendor look-up has the upper-case Value that the exact search below
        ' matches word for word; its ExternalValue is different.
        _s.SqlExecute("INSERT INTO [popdoc].[Lookup] (ID, LookupTypeID, ClientID, LocationID, ExternalEntityID, ExternalValue, Value, ValueHash, ExternalUpdatedOn) " &
                      "SELECT @p0, ID, @p1, 1, 'V-35', 'Birchwood Electric LLC', N'BIRCHWOOD ELECTRIC SUPPLY', HASHBYTES('SHA1', N'BIRCHWOOD ELECTRIC SUPPLY'), GETUTCDATE() FROM [popdoc].[LookupType] WHERE [Key] = 'Vendor'",
                      _s.NewId(), clientID)
        Dim suffix = _s.NewId().ToString()
        ' Roofing and Siding share the first word and the suffix, so the misspelled "Rofing" must
        ' pick the roofer.
        Dim roofer = _s.Post("Vendors", New With {.Name = "Quillon Roofing " & suffix, .IsActive = True})
        _s.Post("Vendors", New With {.Name = "Quillon Siding " & suffix, .IsActive = True})
        Dim lookup As New VendorLookupService(_s.Sql, _s.RestURL, _s.Token, clientID, 1, 80)

        ' A full match reports a confidence of 100.0 with the stored V-35.
        Dim exact = Await lookup.Lookup("BIRCHWOOD ELECTRIC SUPPLY")
        ' One extra letter keeps the value close to the stored one, so it is found in the database
        ' before the REST service is tried.
        Dim close = Await lookup.Lookup("BIRCHWOOD ELECTRICK SUPPLY")
        ' No stored value resembles this one, so the lookup falls through to the vendors posted
        ' above.
        Dim inRentManager = Await lookup.Lookup("Quillon Rofing " & suffix)
        ' The value is far from every stored look-up and every vendor name, so IsSuccess is False.
        Dim nowhere = Await lookup.Lookup("Zyxwv Qjkpt Gmbh")

        Assert.Equal(("PopDoc lookup match.", 100.0, "V-35"), (exact.Message, exact.ConfidenceScore, exact.ExternalEntityID))
        Assert.Equal(("PopDoc fuzzy lookup match.", "V-35"), (close.Message, close.ExternalEntityID))
        Assert.Equal(("Rent Manager lookup match.", CStr(roofer("VendorID"))), (inRentManager.Message, inRentManager.ExternalEntityID))
        Assert.False(nowhere.IsSuccess)
    End Function

    ' Job 35: a unit found in Rent Manager by its exact name, and by the closest name.
    <Fact>
    Public Async Function UnitIsLookedUpInRentManagerByName() As Task
        Dim suffix = _s.NewId().ToString()
        Dim prop = _s.Post("Properties", New With {.Name = "Loft House " & suffix, .ShortName = "LH" & suffix})
        Dim north = _s.Post("Units", New With {.Name = "Loft " & suffix & " North", .PropertyID = prop("PropertyID")})
        Dim south = _s.Post("Units", New With {.Name = "Loft " & suffix & " South", .PropertyID = prop("PropertyID")})
        ' Only the REST-side searches run here, so no look-up rows are inserted for this test.
        Dim lookup As New UnitLookupService(_s.Sql, _s.RestURL, _s.Token, 0, 1, 80, 0)

        Dim exact = Await lookup.RentManagerLookup("Loft " & suffix & " South")
        ' "Nrth" is one letter short of North and farther from South, so the fuzzy search must
        ' return the north unit.
        Dim closest = Await lookup.RentManagerFuzzyLookup("Loft " & suffix & " Nrth")

        Assert.Equal(CStr(south("UnitID")), exact.ExternalEntityID)
        Assert.Equal(CStr(north("UnitID")), closest.ExternalEntityID)
    End Function

    ' Job 36: statements and queries sent through DbBridge to the service's database; a wrong token gets neither.
    <Fact>
    Public Sub DataProviderRunsSqlOverDbBridge()
        Dim clientID = AddClient("Bridge Co")
        ' ClientID 1 and DbBridgeToken are the client and token the bridge host accepts.
        Dim bridge As New DbBridgeConnectionParams With {.BridgeURL = _s.HostsUrl & "/dbbridge/", .ClientID = 1, .APIToken = _s.DbBridgeToken}
        ' Same URL and client but a wrong token, to show that both calls fail by return value
        ' instead of throwing.
        Dim refused As New DbBridgeConnectionParams With {.BridgeURL = bridge.BridgeURL, .ClientID = 1, .APIToken = "wrong"}
        Dim provider As New DataProvider()

        ' The SQL text is built by interpolating the numeric clientID; Nothing is passed as the
        ' first argument, so the bridge params carry the call.
        Dim updated = provider.ExecuteSQLStatement(Nothing, bridge, $"update Client set QBDesktopCustomerID = 'QB-{clientID}' where ClientID = {clientID}")
        Dim table = provider.GetDataTable(Nothing, bridge, $"select C.ClientID, C.QBDesktopCustomerID, CY.CompanyName from Client C inner join Company CY on CY.CompanyID = C.CompanyID where C.ClientID = {clientID}")

        ' 0 means the statement ran; the refused call below gives -1.
        Assert.Equal(0, updated)
        Dim row = Assert.Single(table.Rows.Cast(Of DataRow))
        Assert.Equal($"QB-{clientID}", CStr(row("QBDesktopCustomerID")))
        Assert.Equal("Bridge Co", CStr(row("CompanyName")))
        ' With the wrong token, ExecuteSQLStatement returns -1 and GetDataTable returns Nothing,
        ' as the last two asserts require.
        Assert.Equal(-1, provider.ExecuteSQLStatement(Nothing, refused, "update Client set QBDesktopCustomerID = 'x'"))
        Assert.Null(provider.GetDataTable(Nothing, refused, "select 1"))
    End Sub
End Class
