' Each test stores records through the shared fixture _s and calls one report or note method of
' Properties, Tenants or Units against _s.RestURL with _s.Token. It then checks the ReturnCode and
' the value, rows or notes that come back. Names get a fresh id suffix from Unique so they don't
' clash with records from other tests in the same collection. Tests that read reports over all
' properties pick out their own ids before asserting. Dates set relative to today keep each lease
' past, current or future on whatever day the tests run.
Imports Newtonsoft.Json.Linq

''' <summary>
''' RenriBex's Rent Manager reports (available cash, rent roll, unit availability, delinquency) and history notes
''' against the Rent Manager stand-in (stubs/Hosts), each on data the test stores there first.
''' </summary>
<Collection("StandIns")>
Public Class RentManagerReportsTests
    ''' <summary>
    ''' xUnit injects this fixture for the "StandIns" collection, so data stored by one test stays
    ''' visible to the others in that collection.
    ''' </summary>
    Private ReadOnly _s As StandIns

    Public Sub New(standIns As StandIns)
        _s = standIns
    End Sub

    ''' <summary>
    ''' Appends the next id from _s to the prefix, so names and short names differ between tests and
    ''' between runs against the same data.
    ''' </summary>
    Private Function Unique(prefix As String) As String
        Return prefix & _s.NewId().ToString()
    End Function

    ' Job 24: a property's available cash from its owner's report: payments in less bills paid out, less its open
    ' payables, security deposits held and reserve; a property no owner holds is refused.
    <Fact>
    Public Sub AvailableCashIsThePropertysCashLessWhatIsHeldBack()
        Dim owner = _s.Post("Owners", New With {.Name = Unique("Owner ")})
        Dim deposit = _s.Post("ChargeTypes", New With {.Name = "Security deposit", .IsSecurityDeposit = True})
        ' Only this property has a reserve, and its 100 is one of the amounts taken off in the
        ' expected value.
        Dim held = _s.Post("Properties", New With {.Name = Unique("Elm "), .ShortName = Unique("ELM"), .PrimaryOwnerID = owner("OwnerID"), .ReserveAmount = 100D})
        Dim other = _s.Post("Properties", New With {.Name = Unique("Oak "), .ShortName = Unique("OAK"), .PrimaryOwnerID = owner("OwnerID")})
        Dim unowned = _s.Post("Properties", New With {.Name = Unique("Ash "), .ShortName = Unique("ASH")})
        Dim propertyID = CInt(held("PropertyID"))
        _s.Post("Payments", New With {.PropertyID = propertyID, .Amount = 1400D, .TransactionDate = "2026-01-05"})
        ' This payment goes to another property of the same owner, so it must not count toward
        ' held's cash; this proves the report is narrowed to the one property.
        _s.Post("Payments", New With {.PropertyID = other("PropertyID"), .Amount = 900D, .TransactionDate = "2026-01-05"})
        ' The charge is of the security-deposit type and fully allocated, which gives the 400 held
        ' back.
        _s.Post("Charges", New With {.PropertyID = propertyID, .ChargeTypeID = deposit("ChargeTypeID"), .Amount = 400D, .AmountAllocated = 400D, .TransactionDate = "2026-01-05"})
        ' 200 of this bill is paid out and 100 is still open.
        _s.Post("Bills", New With {.PropertyID = propertyID, .Amount = 300D, .AmountPaid = 200D, .BillDate = "2026-01-10"})
        ' The whole 250 is still open, so open payables total 100 + 250 = 350.
        _s.Post("Bills", New With {.PropertyID = propertyID, .Amount = 250D, .AmountPaid = 0D, .BillDate = "2026-01-12"})
        Dim properties As New Properties()

        Dim cash = properties.GetAvailableCashBalanceForProperty(_s.RestURL, _s.Token, propertyID, True, True, True)
        ' Both calls pass the same flags, so the refusal can only come from the unowned property
        ' having no PrimaryOwnerID.
        Dim refused = properties.GetAvailableCashBalanceForProperty(_s.RestURL, _s.Token, CInt(unowned("PropertyID")), True, True, True)

        Assert.Equal(0, cash.ReturnCode)
        ' The expected value is 1400 in, less 200 paid out, 350 open, 400 in deposits and 100
        ' reserve, which leaves 350.
        Assert.Equal(1400D - 200D - 350D - 400D - 100D, cash.ReturnDataAsDecimal)
        Assert.Equal(-1, refused.ReturnCode)
        Assert.Equal("Could not get owner for property", refused.ErrorMessage)
    End Sub

    ' Job 24: the rent roll as of a past date, over all properties: the lease running then, not the one after it.
    <Fact>
    Public Sub RentRollAsOfAPastDateListsTheLeaseRunningThen()
        Dim propertyID = CInt(_s.Post("Properties", New With {.Name = Unique("Pine "), .ShortName = Unique("PINE")})("PropertyID"))
        Dim unitID = CInt(_s.Post("Units", New With {.Name = "1A", .PropertyID = propertyID})("UnitID"))
        Dim gone = _s.Post("Tenants", New With {.FirstName = "Ida", .LastName = "Lowe", .Name = "Ida Lowe", .Status = "Past", .PropertyID = propertyID})
        Dim now = _s.Post("Tenants", New With {.FirstName = "Jon", .LastName = "Park", .Name = "Jon Park", .Status = "Current", .PropertyID = propertyID})
        ' gone's lease ends two months before today and now's lease starts one month before, so
        ' the two leases don't overlap.
        _s.Post("Leases", New With {.TenantID = gone("TenantID"), .PropertyID = propertyID, .UnitID = unitID, .MoveInDate = "2025-03-01", .MoveOutDate = Date.Today.AddMonths(-2).ToString("yyyy-MM-dd")})
        _s.Post("Leases", New With {.TenantID = now("TenantID"), .PropertyID = propertyID, .UnitID = unitID, .MoveInDate = Date.Today.AddMonths(-1).ToString("yyyy-MM-dd")})

        ' Three months back falls inside gone's lease and before now's lease begins.
        Dim roll = New Tenants().GetRentRollAnalysisReport(_s.RestURL, _s.Token, AsOfDate:=Date.Today.AddMonths(-3))

        Assert.Equal(0, roll.ReturnCode)
        ' The roll covers all properties, so rows are filtered to this unit; exactly one row
        ' proves the later lease is not listed as well.
        Dim row = Assert.Single(roll.ReturnDataAsDataTable.Rows.Cast(Of DataRow), Function(r) CInt(r("UnitID")) = unitID)
        Assert.Equal(CInt(gone("TenantID")), CInt(row("TenantID")))
        Assert.Equal(New Date(2025, 3, 1), CDate(row("MoveInDate")))
    End Sub

    ' Job 24: unit availability of a property: vacant, vacant and pre-leased, and occupied on notice, each with the
    ' day it comes free; a unit occupied with no notice is not available.
    <Fact>
    Public Sub UnitAvailabilityGroupsAPropertysUnitsByVacancyAndNotice()
        Dim propertyID = CInt(_s.Post("Properties", New With {.Name = Unique("Cedar "), .ShortName = Unique("CEDAR")})("PropertyID"))
        ' day(n) is today moved by n months.
        Dim day = Function(months As Integer) Date.Today.AddMonths(months)
        ' Creates a unit with one lease that has no tenant and returns the unit's id; a move-out
        ' of Nothing leaves the lease open.
        Dim unitLeased = Function(name As String, moveIn As Date, moveOut As Date?)
                             Dim unitID = CInt(_s.Post("Units", New With {.Name = name, .PropertyID = propertyID})("UnitID"))
                             _s.Post("Leases", New With {.UnitID = unitID, .PropertyID = propertyID, .MoveInDate = moveIn, .MoveOutDate = moveOut})
                             Return unitID
                         End Function
        ' V1's lease ended a month ago, so the unit is vacant with nothing after it.
        Dim vacant = unitLeased("V1", day(-12), day(-1))
        ' P1 has no current lease, and one starts next month.
        Dim preLeased = unitLeased("P1", day(1), Nothing)
        ' N1 is occupied now but has a move-out in two months, which puts it on notice.
        Dim onNotice = unitLeased("N1", day(-12), day(2))
        ' S1's lease is open with no move-out, so S1 must be left out of the result.
        unitLeased("S1", day(-12), Nothing)

        ' Passing only this property keeps other tests' units out, which the exact key check below
        ' relies on.
        Dim result = New Units().GetUnitAvailability(_s.RestURL, _s.Token, _s.RmDb, "", MakeReady.MakeReadyActionIDsToUse.Maintenance,
                                                     New List(Of Properties) From {New Properties With {.PropertyID = propertyID}})

        Assert.Equal(0, result.ReturnCode)
        Dim rows = result.ReturnDataAsDataTable.Rows.Cast(Of DataRow).ToDictionary(Function(r) CInt(r("UnitID")))
        ' Sorting both sides compares the sets, so this checks that S1 is missing and that nothing
        ' extra appears.
        Assert.Equal({vacant, preLeased, onNotice}.OrderBy(Function(i) i), rows.Keys.OrderBy(Function(i) i))
        Assert.Equal("Vacant & Not Pre-Leased", CStr(rows(vacant)("Group")))
        ' A unit becomes available the day after its move-out.
        Assert.Equal(day(-1).AddDays(1), CDate(rows(vacant)("AvailableDate")))
        Assert.Equal("Vacant & Pre-Leased", CStr(rows(preLeased)("Group")))
        Assert.Equal(day(1), CDate(rows(preLeased)("MoveInDate")))
        Assert.Equal("Occupied & Not Pre-Leased", CStr(rows(onNotice)("Group")))
        Assert.Equal(day(2).AddDays(1), CDate(rows(onNotice)("AvailableDate")))
    End Sub

    ' Job 24: the delinquency report lists a tenant who owes, with unit and move-in date, and not one paid up.
    <Fact>
    Public Sub DelinquencyReportListsTheTenantsWhoOwe()
        Dim propertyID = CInt(_s.Post("Properties", New With {.Name = Unique("Fir "), .ShortName = Unique("FIR")})("PropertyID"))
        ' Gives a new tenant a unit, a lease and one 500 charge with 500 minus owed allocated: 2B
        ' gets 180 allocated and still owes 320, while 2C is fully allocated.
        Dim tenantIn = Function(unitName As String, owed As Decimal)
                           Dim unitID = CInt(_s.Post("Units", New With {.Name = unitName, .PropertyID = propertyID})("UnitID"))
                           Dim tenantID = CInt(_s.Post("Tenants", New With {.Name = Unique("Tenant "), .Status = "Current", .PropertyID = propertyID})("TenantID"))
                           _s.Post("Leases", New With {.TenantID = tenantID, .PropertyID = propertyID, .UnitID = unitID, .MoveInDate = "2025-09-01"})
                           _s.Post("Charges", New With {.AccountID = tenantID, .PropertyID = propertyID, .Amount = 500D, .AmountAllocated = 500D - owed, .TransactionDate = "2026-01-01"})
                           Return tenantID
                       End Function
        Dim owing = tenantIn("2B", 320D)
        Dim paidUp = tenantIn("2C", 0D)

        Dim report = New Tenants().GetDelinquencyReport(_s.RestURL, _s.Token)

        Assert.Equal(0, report.ReturnCode)
        ' Filtering to both tenants and expecting one row proves the paid-up tenant is absent.
        Dim row = Assert.Single(report.ReturnDataAsDataTable.Rows.Cast(Of DataRow), Function(r) {owing, paidUp}.Contains(CInt(r("TenantID"))))
        Assert.Equal(owing, CInt(row("TenantID")))
        Assert.Equal("2B", CStr(row("UnitName")))
        Assert.Equal(New Date(2025, 9, 1), CDate(row("MoveInDate")))
    End Sub

    ' Job 27: a note deleted from a tenant's history; the tenant's other note stays.
    <Fact>
    Public Sub TenantHistoryNoteIsDeleted()
        Dim tenantID = CInt(_s.Post("Tenants", New With {.FirstName = "Kai", .LastName = "Roe", .Status = "Current"})("TenantID"))
        Dim tenants As New Tenants()
        tenants.AddTenantHistoryNote(_s.RestURL, _s.Token, New History With {.ParentID = tenantID, .Note = "Kept", .HistoryDate = New Date(2026, 3, 2)})
        Dim added = tenants.AddTenantHistoryNote(_s.RestURL, _s.Token, New History With {.ParentID = tenantID, .Note = "Dropped", .HistoryDate = New Date(2026, 3, 3)})
        ' The recursive "$..HistoryID" path finds the id wherever it sits in the returned JSON.
        Dim historyID = CInt(JToken.Parse(added.ReturnDataAsJSON).SelectToken("$..HistoryID"))

        ' Only ParentID and HistoryID are set on the note to delete.
        Dim deleted = tenants.DeleteTenantHistoryNote(_s.RestURL, _s.Token, New History With {.ParentID = tenantID, .HistoryID = historyID})

        Assert.Equal(0, deleted.ReturnCode)
        ' The history is read back from _s, not from the delete result, so the check sees what was
        ' actually stored.
        Assert.Equal({"Kept"}, _s.Get($"Tenants/{tenantID}/History").Select(Function(n) CStr(n("Note"))).ToArray())
    End Sub
End Class
