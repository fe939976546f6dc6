' Runs RenriBex's Rent Manager calls end to end: sign-in and roles, system preferences, tenants,
' properties, units, leases and locations, the mailing listings, user-defined values, history
' notes with attachments, service issues and tech times, make-readies and inspections, charges,
' bills, invoices and terms, letter and statement runs, and texts and e-mails. Each test first
' stores its own records through _s: REST posts, SQL run directly on the database, or blobs. It
' then calls the class under test with _s.RestURL and _s.Token, or with _s.RmDb, and checks the
' answer against what it stored, often by reading back with _s.Get. The data is shared by all
' tests and all runs. For that reason names go through Unique, keys come from _s.NewId, and rows
' are picked out by id wherever other tests' records may also appear.
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json.Linq

''' <summary>
''' RenriBex's data and services jobs against the Rent Manager stand-in (stubs/Hosts) and its database on MariaDB,
''' each on data the test stores there first.
''' </summary>
<Collection("StandIns")>
Public Class RentManagerJobsTests
    ''' <summary>
    ''' xUnit passes the StandIns instance shared by the "StandIns" collection to each new instance
    ''' of this class, so every test posts to and reads from the same data.
    ''' </summary>
    Private ReadOnly _s As StandIns

    Public Sub New(standIns As StandIns)
        _s = standIns
    End Sub

    ''' <summary>
    ''' Adding a fresh id to each name keeps records from other tests and earlier runs from matching
    ''' this test's name filters, which the Assert.Single calls depend on.
    ''' </summary>
    Private Function Unique(prefix As String) As String
        Return prefix & _s.NewId().ToString()
    End Function

    ' Job 22: sign-in and roles.
    <Fact>
    Public Sub SignInGivesATokenThatReadsTheUsersRoles()
        ' A unique user name lets both sign-in and the GetUserIDForUserName lookup match only this
        ' user.
        Dim userName = Unique("manager")
        Dim user = _s.Post("Users", New With {.Username = userName, .Password = "s3cret", .Name = "Pat Manager"})
        Dim role = _s.Post("Roles", New With {.Name = "Leasing " & userName, .IsActive = True})
        ' Linking the user to the new role is what makes GetUserRoles return exactly one row.
        _s.Post("UserRoles", New With {.UserID = user("UserID"), .RoleID = role("RoleID")})
        Dim security As New Security()

        Dim token = security.AuthenticateRentManagerUser(_s.RestURL, 1, userName, "s3cret")
        ' The roles are read with the token from the sign-in above, so the two calls must run in
        ' this order.
        Dim roles = security.GetUserRoles(_s.RestURL, token, CInt(user("UserID")))

        Assert.False(String.IsNullOrEmpty(token))
        Dim row = Assert.Single(roles.Rows.Cast(Of DataRow))
        Assert.Equal(CInt(role("RoleID")), CInt(row("RoleID")))
        Assert.Equal(userName, CStr(row("UserName")))
        ' The role's name is expected in the LastName column of the roles table.
        Assert.Equal("Leasing " & userName, CStr(row("LastName")))
        Assert.Equal(CInt(user("UserID")), security.GetUserIDForUserName(_s.RestURL, token, userName))
        ' A wrong password is expected to give an empty token, not an exception.
        Assert.Equal("", security.AuthenticateRentManagerUser(_s.RestURL, 1, userName, "wrong"))
    End Sub

    ' Job 23: the client's Rent Manager settings; a bad token gives no table.
    <Fact>
    Public Sub SystemPreferencesAreReadByNameAndABadTokenGivesNone()
        ' The unique preference name lets the name filter return a single row even though other
        ' preferences are stored alongside it.
        Dim name = Unique("LateFeeDays")
        _s.Post("SystemPreferences", New With {.Name = name, .Value = "5"})
        ' A second preference under another name checks that the filter leaves out preferences it
        ' was not asked for.
        _s.Post("SystemPreferences", New With {.Name = Unique("Other"), .Value = "x"})
        Dim system As New PFDataSystem()

        Dim preferences = system.GetRentManagerSystemPreferences(_s.RestURL, _s.Token, name)
        ' A refused token is expected to give a table with no columns at all, not an exception.
        Dim refused = system.GetRentManagerSystemPreferences(_s.RestURL, "not-a-token", name)

        Dim row = Assert.Single(preferences.Rows.Cast(Of DataRow))
        ' The posted Value "5" comes back in a column named PreferenceValue.
        Assert.Equal("5", CStr(row("PreferenceValue")))
        Assert.Equal(0, refused.Columns.Count)
    End Sub

    ' Job 5: Rent Manager's system preferences become the localized constants; a preference that is
    ' missing keeps its -1.
    <Fact>
    Public Sub LocalizedConstantsComeFromTheSystemPreferences()
        ' The names must match the preferences the constants service reads. The values "12", "3"
        ' and "True" are expected to come back as an integer, an integer and a boolean.
        _s.Post("SystemPreferences", New With {.SystemPreferenceID = 990001, .Name = "ManagementCompanyProperty", .Value = "12"})
        _s.Post("SystemPreferences", New With {.SystemPreferenceID = 990002, .Name = "DefaultBillTerms", .Value = "3"})
        _s.Post("SystemPreferences", New With {.SystemPreferenceID = 990003, .Name = "RequireCategoryForHistoryNotes", .Value = "True"})
        ' The service reads through a PFDataSystem, the same class whose preference lookup the
        ' previous test checks.
        Dim service As New Alvinex.Core.Models.Settings.RentManagerLocalizedConstantsService(New PFDataSystem())

        Dim constants = service.LoadConstants(Microsoft.Extensions.Logging.Abstractions.NullLogger.Instance, _s.RestURL, _s.Token, Nothing)

        Assert.Equal(12, constants.PropertyManagementCompanyPropertyID)
        ' No preference was posted for the vendor id, so it keeps the -1 the constants start with.
        Assert.Equal(-1, constants.PropertyManagementCompanyVendorID)
        Assert.Equal(3, constants.DefaultBillTermID)
        Assert.True(constants.RequireCategoryForHistoryNotes)
    End Sub

    ' Job 24: tenants searched by property with their addresses, then edited.
    <Fact>
    Public Sub TenantsAreFoundByPropertyAndEdited()
        Dim prop = _s.Post("Properties", New With {.Name = Unique("Oak Court "), .ShortName = "OAK"})
        Dim propertyID = CInt(prop("PropertyID"))
        ' The tenant's single primary address is expected in the result because IncludeAddressInfo
        ' is set below.
        Dim tenant = _s.Post("Tenants", New With {.FirstName = "Lee", .LastName = "Park", .Name = "Lee Park", .Status = "Current", .PropertyID = propertyID,
                                                  .Addresses = {New With {.AddressTypeID = 1, .Street = "1 Oak Ct", .City = "Dayton", .State = "OH", .PostalCode = "45402", .IsPrimary = True}}})
        ' This tenant sits on propertyID + 100000, a property this test never posted, so the
        ' property filter must leave it out for Assert.Single to pass.
        _s.Post("Tenants", New With {.FirstName = "Other", .LastName = "Place", .Status = "Current", .PropertyID = propertyID + 100000})
        ' The display id comes from NewId, so the lookup by display id below can match only this
        ' tenant.
        Dim displayID = _s.NewId()

        Dim found = New Tenants().GetTenants(_s.RestURL, _s.Token, New Tenants.GetTenantsParameters With {
            .PropertyIDs = New List(Of Integer) From {propertyID}, .IncludeAddressInfo = True})
        Dim edited = Assert.Single(found.ValueList)
        ' The new display id is set on the found object. EditTenant then sends only the fields
        ' named in its third argument, "TenantID,TenantDisplayID".
        edited.TenantDisplayID = displayID
        Dim saved = edited.EditTenant(_s.RestURL, _s.Token, "TenantID,TenantDisplayID")
        ' Looking the tenant up by the new display id proves the edit was saved in Rent Manager,
        ' not only on the local object.
        Dim byDisplayID = edited.GetTenantForTenantDisplayID(_s.RestURL, _s.Token, displayID)

        ' ReturnCode 0 marks a successful call, both here and in the later checks.
        Assert.Equal(0, found.ReturnCode)
        Assert.Equal(CInt(tenant("TenantID")), edited.TenantID)
        Assert.Equal(0, saved.ReturnCode)
        Dim row = Assert.Single(byDisplayID.Rows.Cast(Of DataRow))
        Assert.Equal(edited.TenantID, CInt(row("TenantID")))
        Assert.Equal("Park", CStr(row("LastName")))
    End Sub

    ' Job 24: a property with its primary address; an unknown id gives no row.
    <Fact>
    Public Sub PropertyComesWithItsPrimaryAddress()
        ' The non-primary address is listed first, so a lookup that took the first address instead
        ' of the primary one would fail the Street check.
        Dim prop = _s.Post("Properties", New With {.Name = Unique("Elm Row "), .ShortName = "ELM", .Email = "office@elm.test",
                                                   .Addresses = {New With {.AddressTypeID = 2, .Street = "9 Side St", .City = "Troy", .State = "OH", .PostalCode = "45373", .IsPrimary = False},
                                                                 New With {.AddressTypeID = 1, .Street = "10 Elm Row", .City = "Dayton", .State = "OH", .PostalCode = "45402", .IsPrimary = True}}})
        Dim properties As New Properties()

        Dim table = properties.GetProperty(_s.RestURL, _s.Token, CInt(prop("PropertyID")), GetPrimaryAddress:=True)
        ' 987654321 is an id this test never posts; the result is expected to be an empty table,
        ' not an error.
        Dim unknown = properties.GetProperty(_s.RestURL, _s.Token, 987654321, GetPrimaryAddress:=True)

        Dim row = Assert.Single(table.Rows.Cast(Of DataRow))
        Assert.Equal("10 Elm Row", CStr(row("Street")))
        Assert.Equal("45402", CStr(row("PostalCode")))
        ' The property's e-mail is returned in the same row as its primary address.
        Assert.Equal("office@elm.test", CStr(row("Email")))
        Assert.Empty(unknown.Rows)
    End Sub

    ' Job 24: the units a tenant leases, read from the Rent Manager database.
    <Fact>
    Public Sub UnitsForATenantComeFromTheRentManagerDatabase()
        ' Every key comes from NewId because these rows are inserted straight into the database
        ' and must not collide with rows from other tests.
        Dim propertyID = _s.NewId(), unitA = _s.NewId(), unitB = _s.NewId(), tenantID = _s.NewId()
        _s.RmDbExecute("INSERT INTO entities (EntityID, Name, ShortName) VALUES (@p0, 'Maple Flats', 'MAPLE')", propertyID)
        ' B2 is inserted before A1 to check that the result is sorted by unit name rather than by
        ' insertion order.
        _s.RmDbExecute("INSERT INTO subentities (SubEntityID, EntityID, Name) VALUES (@p0, @p1, 'B2'), (@p2, @p1, 'A1')", unitB, propertyID, unitA)
        ' The lease on A1 ended in 2021, yet the assertion still expects A1. The list therefore
        ' covers a tenant's past leases as well as the current one.
        _s.RmDbExecute("INSERT INTO leases (LeaseID, CustomerID, UnitID, MoveInDate, MoveOutDate) VALUES (@p0, @p1, @p2, '2024-01-01', NULL), (@p3, @p1, @p4, '2020-01-01', '2021-01-01')",
                       _s.NewId(), tenantID, unitB, _s.NewId(), unitA)

        Dim units = New Units().GetUnitsForTenant(_s.RmDb, tenantID)

        ' Each unit is formatted as "Name (ShortName)", for example "A1 (MAPLE)".
        Assert.Equal({"A1 (MAPLE)", "B2 (MAPLE)"}, units.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PropertyUnit"))).ToArray())
    End Sub

    ' Job 24: a unit's current lease (not its ended one) with its tenant, then renewed to a new end date.
    <Fact>
    Public Sub UnitsCurrentLeaseIsListedAndRenewed()
        Dim prop = _s.Post("Properties", New With {.Name = Unique("Pine "), .ShortName = "PINE"})
        Dim unit = _s.Post("Units", New With {.Name = "3C", .PropertyID = prop("PropertyID")})
        ' A current and a past tenant are both posted on the same unit, so the lease listing has
        ' to choose between them.
        Dim current = _s.Post("Tenants", New With {.FirstName = "Mo", .LastName = "Reed", .Status = "Current"})
        Dim past = _s.Post("Tenants", New With {.FirstName = "Al", .LastName = "Vance", .Status = "Past"})
        ' Nothing is cast to String so the anonymous type gets a typed property that is sent as
        ' null, meaning the lease has not ended.
        Dim lease = _s.Post("Leases", New With {.UnitID = unit("UnitID"), .PropertyID = prop("PropertyID"), .TenantID = current("TenantID"), .MoveOutDate = CType(Nothing, String),
                                                .StartDate = "2025-07-01", .EndDate = "2026-06-30"})
        ' The past tenant's lease ended on 2024-06-30, and GetLeasesForUnit is expected to leave
        ' it out.
        _s.Post("Leases", New With {.UnitID = unit("UnitID"), .PropertyID = prop("PropertyID"), .TenantID = past("TenantID"), .MoveOutDate = "2024-06-30"})
        Dim leases As New Leases()

        Dim forUnit = leases.GetLeasesForUnit(_s.RestURL, _s.Token, CInt(unit("UnitID")))
        ' The lease is renewed from 2026-07-01, signed 2026-05-01, with a new end date of
        ' 2027-06-30.
        Dim renewed = leases.RenewLease(_s.RestURL, _s.Token, CInt(lease("LeaseID")), CInt(unit("UnitID")), New Date(2026, 7, 1),
                                        SignDate:=New Date(2026, 5, 1), EndDate:=New Date(2027, 6, 30))

        Dim row = Assert.Single(forUnit.Rows.Cast(Of DataRow))
        Assert.Equal(CInt(lease("LeaseID")), CInt(row("LeaseID")))
        ' The row joins lease, tenant and unit: LastName comes from the current tenant and Name
        ' from the unit.
        Assert.Equal("Reed", CStr(row("LastName")))
        Assert.Equal("3C", CStr(row("Name")))
        Assert.Equal(0, renewed.ReturnCode)
        ' The renewal is read back through the lease with embeds=LeaseRenewals; exactly one
        ' renewal must exist, and it must carry the requested end date.
        Dim renewal = Assert.Single(CType(_s.Get($"Leases/{lease("LeaseID")}?embeds=LeaseRenewals")("LeaseRenewals"), JArray))
        Assert.Equal(New Date(2027, 6, 30), CDate(renewal("EndDate")))
    End Sub

    ' Job 24: the current location is the one named after the token ("token|location"); a location Rent Manager
    ' does not have gives no row.
    <Fact>
    Public Sub CurrentLocationFollowsTheLocationInTheToken()
        Dim locationID = _s.NewId()
        _s.Post("Locations", New With {.LocationID = locationID, .Name = "North", .FriendlyName = "North Office"})
        Dim locations As New Locations()

        ' The location id is added to the token after a "|" separator, and GetCurrentLocation is
        ' expected to return that location.
        Dim current = locations.GetCurrentLocation(_s.RestURL, _s.Token & "|" & locationID.ToString())
        ' locationID + 500000 is an id this test never posts, so the result must be empty rather
        ' than fall back to another location.
        Dim unknown = locations.GetCurrentLocation(_s.RestURL, _s.Token & "|" & (locationID + 500000).ToString())

        Dim row = Assert.Single(current.Rows.Cast(Of DataRow))
        Assert.Equal(locationID, CInt(row("LocationID")))
        ' The posted FriendlyName comes back in the LocationFriendlyName column.
        Assert.Equal("North Office", CStr(row("LocationFriendlyName")))
        Assert.Empty(unknown.Rows)
    End Sub

    ' Job 24: the property a unit belongs to.
    <Fact>
    Public Sub UnitKnowsItsProperty()
        Dim prop = _s.Post("Properties", New With {.Name = Unique("Linden "), .ShortName = "LINDEN"})
        Dim unit = _s.Post("Units", New With {.Name = "5B", .PropertyID = prop("PropertyID")})

        ' Only the unit id is passed, so the property has to be found through the unit.
        Dim table = New Properties().GetPropertyForUnit(_s.RestURL, _s.Token, CInt(unit("UnitID")))

        Dim row = Assert.Single(table.Rows.Cast(Of DataRow))
        Assert.Equal(CInt(prop("PropertyID")), CInt(row("PropertyID")))
        ' The row carries the property's ShortName as posted, "LINDEN".
        Assert.Equal("LINDEN", CStr(row("ShortName")))
    End Sub

    ' Job 24: a tenant's current leases as a table with property and unit; an ended lease is left out.
    <Fact>
    Public Sub TenantsCurrentLeasesComeWithPropertyAndUnit()
        Dim prop = _s.Post("Properties", New With {.Name = Unique("Maple "), .ShortName = "MAPLE"})
        Dim unit = _s.Post("Units", New With {.Name = "4C", .PropertyID = prop("PropertyID")})
        Dim oldUnit = _s.Post("Units", New With {.Name = "1A", .PropertyID = prop("PropertyID")})
        Dim tenant = _s.Post("Tenants", New With {.FirstName = "Bo", .LastName = "Lin", .Status = "Current"})
        ' The current lease has a null move-out date. The lease below, on another unit, ended on
        ' 2025-02-28 and must be left out.
        Dim lease = _s.Post("Leases", New With {.TenantID = tenant("TenantID"), .PropertyID = prop("PropertyID"), .UnitID = unit("UnitID"), .MoveInDate = "2025-03-01", .MoveOutDate = CType(Nothing, String)})
        _s.Post("Leases", New With {.TenantID = tenant("TenantID"), .PropertyID = prop("PropertyID"), .UnitID = oldUnit("UnitID"), .MoveInDate = "2023-03-01", .MoveOutDate = "2025-02-28"})

        Dim current = New Leases().GetCurrentLeasesForTenant(_s.RestURL, _s.Token, CInt(tenant("TenantID")))

        Assert.Equal(0, current.ReturnCode)
        ' This call returns a response whose table is read through ReturnDataAsDataTable. Its
        ' columns UnitName and PropertyShortName come from the lease's unit and property.
        Dim row = Assert.Single(current.ReturnDataAsDataTable.Rows.Cast(Of DataRow))
        Assert.Equal(CInt(lease("LeaseID")), CInt(row("LeaseID")))
        Assert.Equal("4C", CStr(row("UnitName")))
        Assert.Equal("MAPLE", CStr(row("PropertyShortName")))
    End Sub

    ' Job 24: the property groups, and the members of one group.
    <Fact>
    Public Sub PropertyGroupListsItsMembers()
        ' The group's Name is unique, so its row in the full list of groups can be matched on both
        ' id and name.
        Dim group = _s.Post("PropertyGroups", New With {.Name = Unique("North side "), .GroupID = 1, .UserID = 0})
        Dim groupID = CInt(group("PropertyGroupID"))
        ' Only this property names the group; Southgate has no group, so the members query must
        ' return just one entry.
        Dim member = _s.Post("Properties", New With {.Name = Unique("Birchwood "), .ShortName = "BIRCHW",
                                                     .PropertyGroups = {New With {.PropertyGroupID = groupID, .Name = CStr(group("Name"))}}})
        _s.Post("Properties", New With {.Name = Unique("Southgate "), .ShortName = "SOUTHG"})
        Dim properties As New Properties()

        Dim groups = New PropertyGroup().GetPropertyGroups(_s.RestURL, _s.Token)
        ' Members are returned as JSON, not a table, and are parsed below with JArray.Parse.
        Dim members = properties.GetPropertiesForGroupUsingEmbeds(_s.RestURL, _s.Token, groupID)

        Assert.Contains(groups.Rows.Cast(Of DataRow), Function(r) CInt(r("PropertyGroupID")) = groupID AndAlso CStr(r("Name")) = CStr(group("Name")))
        Dim found = Assert.Single(JArray.Parse(members.ReturnDataAsJSON))
        Assert.Equal(CInt(member("PropertyID")), CInt(found("PropertyID")))
    End Sub

    ' Job 25: the tenant listing a mailing starts from, one row per tenant lease with owner, unit, address and rent
    ' balance; a tenant whose rent balance is under the threshold is left out.
    <Fact>
    Public Sub TenantListingGivesRecipientsWithRentBalanceOverTheThreshold()
        Dim owner = _s.Post("Owners", New With {.Name = Unique("Owner ")})
        Dim rent = _s.Post("ChargeTypes", New With {.Name = "Rent"})
        Dim fee = _s.Post("ChargeTypes", New With {.Name = "Late fee"})
        ' The property lists Rent as its rent charge type. Under the Rent balance filter, only
        ' charges of that type count toward RentBalance.
        Dim prop = _s.Post("Properties", New With {.Name = Unique("Birch "), .ShortName = Unique("BIRCH"), .IsActive = True,
                                                   .PrimaryOwnerID = owner("OwnerID"), .RentChargeTypeItems = {New With {.ChargeTypeID = rent("ChargeTypeID")}}})
        Dim propertyID = CInt(prop("PropertyID"))
        Dim unitType = _s.Post("UnitTypes", New With {.Name = "Two bedroom", .IsOtherRentableItem = False})
        ' Both tenants are built by AddTenantWithLease with the same unit type, so only their
        ' charges tell them apart.
        Dim owing = AddTenantWithLease(propertyID, CInt(unitType("UnitTypeID")), "Ada", "Stone", "4B")
        Dim paidUp = AddTenantWithLease(propertyID, CInt(unitType("UnitTypeID")), "Ben", "Cole", "5C")
        ' Rent of 500 with 200 allocated leaves 300 open. The 50 late fee is not a rent charge, so
        ' RentBalance stays 300, above the 100 threshold.
        _s.Post("Charges", New With {.AccountID = owing, .ChargeTypeID = rent("ChargeTypeID"), .Amount = 500D, .AmountAllocated = 200D, .PropertyID = propertyID, .TransactionDate = "2026-01-01", .IsFullyAllocated = False})
        _s.Post("Charges", New With {.AccountID = owing, .ChargeTypeID = fee("ChargeTypeID"), .Amount = 50D, .AmountAllocated = 0D, .PropertyID = propertyID, .TransactionDate = "2026-01-01", .IsFullyAllocated = False})
        ' Rent of 500 with 450 allocated leaves 50 open, below the 100 threshold, so this tenant
        ' must be left out.
        _s.Post("Charges", New With {.AccountID = paidUp, .ChargeTypeID = rent("ChargeTypeID"), .Amount = 500D, .AmountAllocated = 450D, .PropertyID = propertyID, .TransactionDate = "2026-01-01", .IsFullyAllocated = False})
        ' The listing is built for this one property with a balance threshold of 100.
        Dim listing As New TenantListing(_s.RestURL, _s.Token, New List(Of Properties) From {New Properties With {.PropertyID = propertyID}}, 100D, 0)

        ' The as-of date, 2026-02-01, falls after the charges dated 2026-01-01. No user-defined
        ' columns are asked for, and only Current tenants.
        Dim result = listing.GetRecipientsForPropertiesAndBalance(New Date(2026, 2, 1), Tenants.BalanceFilterType.Rent,
                                                                  New List(Of UdfListingHelper.UdfColMapKey),
                                                                  New List(Of Tenants.TenantStatus) From {Tenants.TenantStatus.Current})

        ' Item1 of the returned tuple holds the listing table.
        Dim row = Assert.Single(result.Item1.Rows.Cast(Of DataRow))
        Assert.Equal(owing, CInt(row("TenantID")))
        Assert.Equal(300D, CDec(row("RentBalance")))
        Assert.Equal("4B", CStr(row("Unit")))
        Assert.Equal("Two bedroom", CStr(row("UnitTypeName")))
        Assert.Equal(CStr(owner("Name")), CStr(row("Owner")))
        ' The street comes from the primary address that AddTenantWithLease gives every tenant.
        Assert.Equal("12 Birch Ln", CStr(row("Street")))
        ' The tenant has no color set, so the listing shows "Default".
        Assert.Equal("Default", CStr(row("Color")))
    End Sub

    ''' <summary>
    ''' Builds a unit on the property, a Current tenant on that property with a primary address at
    ''' "12 Birch Ln", and a lease tying the two together. It returns the new TenantID. The eviction
    ''' and violation tests also check this street.
    ''' </summary>
    Private Function AddTenantWithLease(propertyID As Integer, unitTypeID As Integer, first As String, last As String, unitName As String) As Integer
        Dim unit = _s.Post("Units", New With {.Name = unitName, .PropertyID = propertyID, .UnitTypeID = unitTypeID})
        Dim tenant = _s.Post("Tenants", New With {.FirstName = first, .LastName = last, .Name = first & " " & last, .Status = "Current", .PropertyID = propertyID,
                                                  .Addresses = {New With {.AddressTypeID = 1, .Street = "12 Birch Ln", .City = "Dayton", .State = "OH", .PostalCode = "45402", .IsPrimary = True}}})
        ' The lease runs from 2025-06-01 to 2026-05-31, so it covers the 2026-02-01 as-of date the
        ' listing tests use.
        _s.Post("Leases", New With {.TenantID = tenant("TenantID"), .PropertyID = propertyID, .UnitID = unit("UnitID"), .StartDate = "2025-06-01", .EndDate = "2026-05-31"})
        Return CInt(tenant("TenantID"))
    End Function

    ' Job 25: the delinquent tenants of a property with the open balance of their rent charges.
    <Fact>
    Public Sub DelinquentTenantsComeWithTheirOpenRentBalance()
        Dim owner = _s.Post("Owners", New With {.Name = Unique("Owner ")})
        Dim rent = _s.Post("ChargeTypes", New With {.Name = "Rent"})
        Dim prop = _s.Post("Properties", New With {.Name = Unique("Spruce "), .ShortName = Unique("SPRUCE"), .IsActive = True,
                                                   .PrimaryOwnerID = owner("OwnerID"), .RentChargeTypeItems = {New With {.ChargeTypeID = rent("ChargeTypeID")}}})
        Dim propertyID = CInt(prop("PropertyID"))
        ' A unit type id of 0 is passed, so the unit is posted without a posted unit type.
        Dim tenantID = AddTenantWithLease(propertyID, 0, "Nia", "Ford", "6A")
        ' Rent of 700 with 100 allocated leaves 600 open, above the 100 threshold passed below.
        _s.Post("Charges", New With {.AccountID = tenantID, .ChargeTypeID = rent("ChargeTypeID"), .Amount = 700D, .AmountAllocated = 100D, .PropertyID = propertyID, .TransactionDate = "2026-01-01", .IsFullyAllocated = False})

        ' The threshold is 100 and the as-of date is 2026-02-01, with the Rent balance filter for
        ' this one property.
        Dim table = New Tenants().GetDelinquentTenants(_s.RestURL, _s.Token, 100D, New Date(2026, 2, 1), 0, 0, 0, 0, 0, 0, 0,
                                                       New List(Of Properties) From {New Properties With {.PropertyID = propertyID}}, Tenants.BalanceFilterType.Rent)

        Dim row = Assert.Single(table.Rows.Cast(Of DataRow))
        Assert.Equal(tenantID, CInt(row("TenantID")))
        Assert.Equal(600D, CDec(row("RentBalance")))
    End Sub

    ' Job 25: the tenant contact listing with one merged envelope per tenant (contact addresses on, the default):
    ' one row for the tenant's two contacts.
    <Fact>
    Public Sub TenantContactsMergeIntoOneEnvelopePerTenant()
        Dim owner = _s.Post("Owners", New With {.Name = Unique("Owner ")})
        Dim prop = _s.Post("Properties", New With {.Name = Unique("Poplar "), .ShortName = Unique("POPLAR"), .IsActive = True, .PrimaryOwnerID = owner("OwnerID")})
        Dim propertyID = CInt(prop("PropertyID"))
        ' The tenant has no charges. Passing a threshold of 0 with the Total balance filter lets
        ' it still give a row.
        Dim tenantID = AddTenantWithLease(propertyID, 0, "Ola", "Hunt", "3E")
        For Each first In {"Ola", "Rex"}
            ' Two active contacts are posted under the same tenant, so an option that gave one row
            ' per contact would return two rows.
            _s.Post("Contacts", New With {.TenantID = tenantID, .ParentID = tenantID, .ParentType = "Tenant", .FirstName = first, .LastName = "Hunt", .IsActive = True, .ContactType = New With {.Name = "Spouse"}})
        Next

        Dim result = New Tenants().GetTenantContactsForPropertiesAndBalance(_s.RestURL, _s.Token, 0D, New Date(2026, 2, 1), New List(Of Properties) From {New Properties With {.PropertyID = propertyID}},
            Tenants.BalanceFilterType.Total, 0, New List(Of UdfListingHelper.UdfColMapKey), New List(Of Tenants.TenantStatus) From {Tenants.TenantStatus.Current},
            ContactEnvelopOption:=ContactEnvelopOption.MergePerTenant)

        Dim row = Assert.Single(result.Item1.Rows.Cast(Of DataRow))
        Assert.Equal(tenantID, CInt(row("TenantID")))
        ' The merged row carries ContactID -1, since it stands for both contacts rather than
        ' either one.
        Assert.Equal(-1, CInt(row("ContactID")))
    End Sub

    ' Job 25: the vendor listing of active vendors, one row each with its address of the asked type.
    <Fact>
    Public Sub VendorListingGivesActiveVendorsWithTheirMailingAddress()
        ' Address type 2 is the primary one and type 3, the PO Box, is not. The listing below asks
        ' for type 3 and must return that address even though it is not primary.
        Dim active = _s.Post("Vendors", New With {.Name = Unique("Active Vendor "), .IsActive = True, .Is1099 = True, .PaymentMethod = "Check",
                                                  .Addresses = {New With {.AddressTypeID = 2, .Street = "1 Shop Rd", .City = "Kent", .State = "OH", .PostalCode = "44240", .IsPrimary = True},
                                                                New With {.AddressTypeID = 3, .Street = "PO Box 9", .City = "Kent", .State = "OH", .PostalCode = "44241", .IsPrimary = False}}})
        Dim inactive = _s.Post("Vendors", New With {.Name = Unique("Inactive Vendor "), .IsActive = False, .Addresses = New Object() {}})

        ' The listing asks for address type 3 and the "active" vendors.
        Dim listing = New VendorListing(_s.RestURL, _s.Token, 3, "active").GetRecipients()

        ' Other tests' vendors also appear in the listing, so this test's row is picked out by
        ' VendorID.
        Dim row = listing.Rows.Cast(Of DataRow).Single(Function(r) CInt(r("VendorID")) = CInt(active("VendorID")))
        Assert.Equal("PO Box 9", CStr(row("Street")))
        ' The postal code comes back in a column named ZIP.
        Assert.Equal("44241", CStr(row("ZIP")))
        Assert.Equal(CStr(active("Name")), CStr(row("Vendor")))
        ' The inactive vendor must not appear in the active listing.
        Assert.DoesNotContain(listing.Rows.Cast(Of DataRow), Function(r) CInt(r("VendorID")) = CInt(inactive("VendorID")))
    End Sub

    ' Job 25: the prospect listing of a property's prospects in the asked statuses, each with its owner, address and
    ' color (Default without one).
    <Fact>
    Public Sub ProspectListingGivesAPropertysProspectsInTheAskedStatuses()
        Dim owner = _s.Post("Owners", New With {.Name = Unique("Owner ")})
        Dim prop = _s.Post("Properties", New With {.Name = Unique("Aspen "), .ShortName = Unique("ASPEN"), .PrimaryOwnerID = owner("OwnerID")})
        Dim propertyID = CInt(prop("PropertyID"))
        ' Only the first prospect gets this color.
        Dim green = _s.Post("Colors", New With {.Name = "Green"})
        Dim address = {New With {.AddressTypeID = 1, .Street = "8 Aspen Way", .City = "Lima", .State = "OH", .PostalCode = "45801", .IsPrimary = True}}
        Dim hot = _s.Post("Prospects", New With {.FirstName = "Hal", .LastName = "Ames", .PropertyID = propertyID, .ProspectStatus = 2, .ColorID = green("ColorID"), .Addresses = address})
        Dim warm = _s.Post("Prospects", New With {.FirstName = "Ida", .LastName = "Bell", .PropertyID = propertyID, .ProspectStatus = 2, .Addresses = address})
        ' Status 5 is not among the statuses asked for below, so this prospect must be left out.
        Dim cold = _s.Post("Prospects", New With {.FirstName = "Jon", .LastName = "Cope", .PropertyID = propertyID, .ProspectStatus = 5, .Addresses = address})

        Dim listing = New ProspectListing(_s.RestURL, _s.Token, New List(Of Properties) From {New Properties With {.PropertyID = propertyID}},
                                          New List(Of ProspectStatuses) From {New ProspectStatuses With {.ProspectStatusID = 2}}, 1).GetRecipientsForPropertiesAndStatuses()

        ' The Prospect column joins first and last name, as in "Hal Ames", and the two rows are
        ' expected in this order.
        Assert.Equal({"Hal Ames", "Ida Bell"}, listing.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Prospect"))).ToArray())
        ' The prospect with no ColorID is shown as "Default".
        Assert.Equal({"Green", "Default"}, listing.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Color"))).ToArray())
        Assert.All(listing.Rows.Cast(Of DataRow), Sub(r) Assert.Equal(CStr(owner("Name")), CStr(r("Owner"))))
        Assert.All(listing.Rows.Cast(Of DataRow), Sub(r) Assert.Equal("8 Aspen Way", CStr(r("Street"))))
    End Sub

    ' Job 25: the owner listing of the asked owners in the asked statuses, names split as "Last, First", with balance
    ' and address.
    <Fact>
    Public Sub OwnerListingGivesTheAskedOwnersWithNameBalanceAndAddress()
        Dim address = {New With {.AddressTypeID = 1, .Street = "2 Elm St", .City = "Xenia", .State = "OH", .PostalCode = "45385", .IsPrimary = True}}
        ' The name is stored as "Last, First" and is expected back split into LastName "Lane" and
        ' FirstName "Ivy".
        Dim active = _s.Post("Owners", New With {.Name = "Lane, Ivy", .Status = 1, .DefaultPayMethod = "ACH", .Addresses = address})
        ' This owner is in the asked list, but status 2 is not among the statuses asked for, so it
        ' must be left out.
        Dim inactive = _s.Post("Owners", New With {.Name = "Moss, Eli", .Status = 2, .Addresses = address})
        ' A charge of 120 with 20 allocated gives the balance of 100 asserted below.
        _s.Post("Charges", New With {.AccountID = active("OwnerID"), .Amount = 120D, .AmountAllocated = 20D, .TransactionDate = "2026-02-01"})

        ' Both owners are asked for, so only the status filter can drop the second one.
        Dim listing = New OwnerListing(_s.RestURL, _s.Token, {active, inactive}.Select(Function(o) New Owners With {.OwnerID = CInt(o("OwnerID"))}).ToList(),
                                       New List(Of OwnerStatuses) From {New OwnerStatuses With {.OwnerStatusID = 1}}, 1).GetRecipientsForOwnersAndStatuses()

        Dim row = Assert.Single(listing.Rows.Cast(Of DataRow))
        Assert.Equal(CInt(active("OwnerID")), CInt(row("OwnerID")))
        Assert.Equal("Ivy", CStr(row("FirstName")))
        Assert.Equal("Lane", CStr(row("LastName")))
        Assert.Equal(100D, CDec(row("Balance")))
        ' The owner's DefaultPayMethod comes back in the PaymentMethod column.
        Assert.Equal("ACH", CStr(row("PaymentMethod")))
        Assert.Equal("2 Elm St", CStr(row("Street")))
    End Sub

    ' Job 25: the eviction listing: tenants with an eviction for the asked reason, each with its lease's unit and the
    ' property's owner.
    <Fact>
    Public Sub EvictionListingGivesTheTenantsUnderEviction()
        Dim owner = _s.Post("Owners", New With {.Name = Unique("Owner ")})
        Dim prop = _s.Post("Properties", New With {.Name = Unique("Willow "), .ShortName = Unique("WILLOW"), .IsActive = True, .PrimaryOwnerID = owner("OwnerID")})
        Dim propertyID = CInt(prop("PropertyID"))
        ' Two eviction reasons are posted, and only the first is passed in the filter below.
        Dim reason = _s.Post("EvictionReasons", New With {.Name = Unique("Non-payment ")})
        Dim otherReason = _s.Post("EvictionReasons", New With {.Name = Unique("Noise ")})
        Dim evicted = AddTenantWithLease(propertyID, 0, "Kai", "Ross", "9D")
        Dim other = AddTenantWithLease(propertyID, 0, "Lou", "Penn", "9E")
        ' The eviction names the tenant through CustomerID.
        _s.Post("Evictions", New With {.CustomerID = evicted, .EvictionReasonID = reason("EvictionReasonID"), .StartDate = "2026-02-01"})
        _s.Post("Evictions", New With {.CustomerID = other, .EvictionReasonID = otherReason("EvictionReasonID"), .StartDate = "2026-02-01"})

        ' Only the first reason is asked for, with the tenant included, for this one property.
        Dim result = New Evictions().GetEvictionsForProperties(_s.RestURL, _s.Token,
            New Evictions.GetEvictionsParms With {.EvictionReasonIDs = New List(Of Integer) From {CInt(reason("EvictionReasonID"))}, .IncludeTenant = True},
            New List(Of Properties) From {New Properties With {.PropertyID = propertyID}}, 0, New List(Of UdfListingHelper.UdfColMapKey))

        Dim row = Assert.Single(result.Item1.Rows.Cast(Of DataRow))
        Assert.Equal(evicted, CInt(row("TenantID")))
        ' The Resident column is the tenant's first and last name joined.
        Assert.Equal("Kai Ross", CStr(row("Resident")))
        Assert.Equal("9D", CStr(row("Unit")))
        Assert.Equal(CStr(owner("Name")), CStr(row("Owner")))
        ' The street is the one AddTenantWithLease gives every tenant.
        Assert.Equal("12 Birch Ln", CStr(row("Street")))
    End Sub

    ' Job 25: the violation listing: open violations at a property, one row each with its tenant and unit.
    <Fact>
    Public Sub ViolationListingGivesOpenViolationsWithTheirTenant()
        Dim owner = _s.Post("Owners", New With {.Name = Unique("Owner ")})
        Dim prop = _s.Post("Properties", New With {.Name = Unique("Hazel "), .ShortName = Unique("HAZEL"), .IsActive = True, .PrimaryOwnerID = owner("OwnerID")})
        Dim propertyID = CInt(prop("PropertyID"))
        ' AddTenantWithLease already creates a unit named 2F. A second unit with the same name is
        ' posted here, and the violations refer to that one.
        Dim tenantID = AddTenantWithLease(propertyID, 0, "Max", "Orr", "2F")
        Dim unit = _s.Post("Units", New With {.Name = "2F", .PropertyID = propertyID})
        _s.Post("Violations", New With {.TenantID = tenantID, .PropertyID = propertyID, .UnitID = unit("UnitID"), .IsClosed = False, .ViolationDate = "2026-02-10"})
        ' This violation is closed, and the IsClosed False filter below must leave it out.
        _s.Post("Violations", New With {.TenantID = tenantID, .PropertyID = propertyID, .UnitID = unit("UnitID"), .IsClosed = True, .ViolationDate = "2025-02-10"})

        Dim result = New Violations().GetViolationsForProperties(_s.RestURL, _s.Token,
            New Violations.GetViolationsParms With {.PropertyIDs = New List(Of Integer) From {propertyID}, .IsClosed = False, .IncludeTenant = True, .IncludeUnit = True},
            0, New List(Of UdfListingHelper.UdfColMapKey))

        Dim row = Assert.Single(result.Item1.Rows.Cast(Of DataRow))
        Assert.Equal(tenantID, CInt(row("TenantID")))
        Assert.Equal("12 Birch Ln", CStr(row("Street")))
        Assert.Equal(CStr(owner("Name")), CStr(row("Owner")))
        ' A violation with no color set shows "Default".
        Assert.Equal("Default", CStr(row("Color")))
    End Sub

    ' Job 26: a contact created on a tenant with a user-defined value, then found by its tenant with that value.
    <Fact>
    Public Sub ContactIsCreatedOnATenantAndFoundWithItsUserDefinedValue()
        Dim tenant = _s.Post("Tenants", New With {.FirstName = "Kim", .LastName = "Ray", .Status = "Current"})
        ' The field's ParentType is Contact, so its values belong to contacts rather than tenants.
        Dim field = _s.Post("UserDefinedFields", New With {.Name = Unique("Permissions"), .ParentType = "Contact", .FieldType = "Text"})
        Dim contact As New Contact With {.FirstName = "Sam", .LastName = "Ray", .Email = "sam@ray.test", .IsActive = True,
                                         .ParentID = CInt(tenant("TenantID")), .ParentType = "Tenant"}
        ' The value is the Contact.PermissionsReceivesPaymentSummary constant, compared unchanged
        ' after the read-back.
        contact.UserDefinedValues.Add(New UserDefinedFields.UserDefinedValue With {.UserDefinedFieldID = CInt(field("UserDefinedFieldID")), .Value = Contact.PermissionsReceivesPaymentSummary})

        Dim created = contact.Create(_s.RestURL, _s.Token)
        ' The filter asks for contacts under this tenant that have an e-mail, with their
        ' user-defined values. The new contact has an e-mail, so it must be found.
        Dim found = contact.GetContacts(_s.RestURL, _s.Token, New Contact.GetContactsFilterParms With {
            .ParentIDs = New List(Of Integer) From {CInt(tenant("TenantID"))}, .IncludeUserDefinedValues = True, .OnlyContactsWithEmails = True})

        Assert.Equal(0, created.ReturnCode)
        Dim saved = Assert.Single(found.ValueList)
        Assert.Equal("sam@ray.test", saved.Email)
        Assert.Equal(Contact.PermissionsReceivesPaymentSummary, Assert.Single(saved.UserDefinedValues).Value)
    End Sub

    ' Job 26: a tenant's user-defined value set, then read back for that tenant and field.
    <Fact>
    Public Sub TenantUserDefinedValueIsUpdatedAndReadBack()
        Dim tenant = _s.Post("Tenants", New With {.FirstName = "Joe", .LastName = "Fry", .Status = "Current"})
        Dim tenantID = CInt(tenant("TenantID"))
        Dim field = _s.Post("UserDefinedFields", New With {.Name = Unique("MTM renewal"), .ParentType = "Tenant", .FieldType = "Text"})
        Dim fieldID = CInt(field("UserDefinedFieldID"))
        Dim tenants As New Tenants()

        ' The date is stored as text, "2026-07-01", because the field's type is Text.
        Dim updated = tenants.UpdateUserDefinedField(_s.RestURL, _s.Token, tenantID, fieldID, "2026-07-01")
        ' The read is limited to this tenant and this field. The single JSON entry must carry the
        ' tenant id as ParentID.
        Dim values = tenants.GetUserDefinedValues(_s.RestURL, _s.Token, New List(Of Tenants) From {New Tenants With {.TenantID = tenantID}},
                                                  New List(Of UserDefinedFields) From {New UserDefinedFields With {.UserDefinedFieldID = fieldID}})

        Assert.Equal(0, updated.ReturnCode)
        Dim value = Assert.Single(JArray.Parse(values.ReturnDataAsJSON))
        Assert.Equal(tenantID, CInt(value("ParentID")))
        Assert.Equal("2026-07-01", CStr(value("Value")))
    End Sub

    ' Job 26: tenants' user-defined values are asked 200 tenants at a time; a batch with no values does not end the
    ' search before the tenant that has one.
    <Fact>
    Public Sub TenantUserDefinedValuesAreFoundPastABatchWithNone()
        Dim tenantID = CInt(_s.Post("Tenants", New With {.FirstName = "Uma", .LastName = "Dale", .Status = "Current"})("TenantID"))
        ' The field is new, so no tenant but this one has a value for it.
        Dim fieldID = CInt(_s.Post("UserDefinedFields", New With {.Name = Unique("Pet "), .ParentType = "Tenant", .FieldType = "Text"})("UserDefinedFieldID"))
        _s.Post($"Tenants/{tenantID}/UserDefinedValues", New With {.UserDefinedFieldID = fieldID, .Value = "Cat"})
        ' This asks for 201 tenants: ids tenantID + 1 to tenantID + 200 first, then the real
        ' tenant last. With 200 per batch, the first batch returns nothing and the tenant with a
        ' value comes alone in the second batch.
        Dim asked = Enumerable.Range(1, 200).Select(Function(i) New Tenants With {.TenantID = tenantID + i}).Append(New Tenants With {.TenantID = tenantID}).ToList()

        Dim values = New Tenants().GetUserDefinedValues(_s.RestURL, _s.Token, asked, New List(Of UserDefinedFields) From {New UserDefinedFields With {.UserDefinedFieldID = fieldID}})

        Dim value = Assert.Single(JArray.Parse(values.ReturnDataAsJSON))
        Assert.Equal(tenantID, CInt(value("ParentID")))
        Assert.Equal("Cat", CStr(value("Value")))
    End Sub

    ' Job 26: a user-defined field's choices, one row per entry of its combo list; an unknown field gives none.
    <Fact>
    Public Sub UserDefinedFieldGivesItsComboListChoices()
        ' The combo list "Annual|Month to month||Seasonal" splits on "|" into four entries. The
        ' doubled separator gives an empty third choice, which the assertion expects as a row.
        Dim field = _s.Post("UserDefinedFields", New With {.Name = Unique("Lease type "), .ParentType = "Tenant", .FieldType = "ComboBox", .ComboList = "Annual|Month to month||Seasonal",
                                                          .DefaultValue = "Annual", .IsRequired = False, .PrecisionValue = 0, .SortOrder = 1})
        Dim fields As New UserDefinedFields()

        Dim choices = fields.GetUserDefinedFieldComboList(_s.RestURL, _s.Token, CInt(field("UserDefinedFieldID")))
        Dim unknown = fields.GetUserDefinedFieldComboList(_s.RestURL, _s.Token, 987654321)

        Assert.Equal({"Annual", "Month to month", "", "Seasonal"}, choices.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Value"))).ToArray())
        ' The fourth row has Index 3, so choices are numbered from 0 in list order.
        Assert.Equal(3, CInt(choices.Rows(3)("Index")))
        ' 987654321 is an id this test never posts; it is expected to give an empty table.
        Assert.Empty(unknown.Rows)
    End Sub

    ' Job 27: a note on a tenant's history, a file attached to it and fetched back by its download link; a file that
    ' is not there is refused before anything is sent.
    <Fact>
    Public Sub HistoryNoteTakesAnAttachmentThatDownloadsAgain()
        Dim tenant = _s.Post("Tenants", New With {.FirstName = "Val", .LastName = "Ng", .Status = "Current"})
        Dim note As New History With {.ParentID = CInt(tenant("TenantID")), .Note = "Letter mailed", .HistoryDate = New Date(2026, 3, 2)}
        Dim file = Path.Combine(Path.GetTempPath(), Unique("letter") & ".pdf")
        ' The bytes include the file's unique path, so the downloaded content can only match this
        ' file.
        Dim bytes = Encoding.ASCII.GetBytes("%PDF-1.4 letter " & file)
        IO.File.WriteAllBytes(file, bytes)
        Dim history As New History()

        ' The note's id is found with SelectToken "$..HistoryID", which searches at any depth and
        ' so works whether the reply is one object or an array.
        Dim added = New Tenants().AddTenantHistoryNote(_s.RestURL, _s.Token, note)
        Dim historyID = CInt(JToken.Parse(added.ReturnDataAsJSON).SelectToken("$..HistoryID"))
        ' The attachment needs the HistoryID of the note created above, so the note must exist
        ' first.
        Dim attached = history.AttachFileToHistory(_s.RestURL, _s.Token, historyID, file)
        ' A path ending in ".gone" that does not exist is expected to give HttpStatus NotFound,
        ' not an exception.
        Dim missing = history.AttachFileToHistory(_s.RestURL, _s.Token, historyID, file & ".gone")
        Dim links = history.GetPictureURLs(_s.RestURL, _s.Token, historyID)
        Dim downloaded As New MemoryStream()
        ' GetPictureURLs returns the download link as ReturnDataAsString. The file is fetched with
        ' the same token and written into the MemoryStream.
        Dim download = New RentManagerAPIHelper().GetRentManagerFileAsMemoryStream(links.ReturnDataAsString, _s.Token, downloaded)

        Assert.Equal(0, added.ReturnCode)
        Assert.Equal(0, attached.ReturnCode)
        Assert.Equal(Net.HttpStatusCode.NotFound, missing.HttpStatus)
        Assert.Equal(0, download.ReturnCode)
        ' The download must equal the uploaded bytes exactly.
        Assert.Equal(bytes, downloaded.ToArray())
        IO.File.Delete(file)
    End Sub

    ' Job 27: notes for two tenants, each with its stored letter from blob storage, posted in one request and matched
    ' back by their meta tags; each file downloads again from its note.
    <Fact>
    Public Async Function HistoryNotesTakeTheirStoredLettersAlong() As Task
        Dim notes As New List(Of HistoryAttachment)
        Dim letters As New Dictionary(Of String, Byte())
        For Each name In {"Ruth", "Saul"}
            Dim tenant = _s.Post("Tenants", New With {.FirstName = name, .LastName = "Kerr", .Status = "Current"})
            ' The unique tag is used three times: as the note's MetaTag, as the attachment's
            ' MetaTag, and as the key to the expected bytes in letters.
            Dim tag = Unique("letter-")
            letters(tag) = Encoding.ASCII.GetBytes("%PDF-1.4 letter for " & name)
            ' PutBlob stores the bytes and returns the file definition that the attachment points
            ' to.
            Dim file = _s.PutBlob("letters", $"sent/{tag}.pdf", letters(tag))
            notes.Add(New HistoryAttachment With {.ParentID = CInt(tenant("TenantID")), .Note = "Letter mailed to " & name, .HistoryDate = New Date(2026, 3, 2), .MetaTag = tag,
                                                  .HistoryAttachments = New List(Of HistoryAttachmentDetail) From {
                                                      New HistoryAttachmentDetail With {.File = New HistoryAttachmentFile With {.AzureFile = file, .MetaTag = tag}}}})
        Next
        ' The BlobService is built over _s.Blob so AddTenantHistoryNotes can read the stored
        ' letters from blob storage.
        Dim blobs As New Alvinex.Core.BlobStorage.BlobService(New Azure.Storage.Blobs.BlobServiceClient(_s.Blob))

        ' Both notes are sent in one call; the results come back one per note.
        Dim results = Await New Tenants().AddTenantHistoryNotes(blobs, _s.RestURL, _s.Token, notes)

        Assert.Equal(2, results.Count)
        For Each result In results
            Assert.Equal(0, result.PFDataResponse.ReturnCode)
            ' Matching Request and Response by MetaTag and ParentID checks that each answer was
            ' paired with its own note.
            Assert.Equal(result.Request.MetaTag, result.Response.MetaTag)
            Assert.Equal(result.Request.ParentID, result.Response.ParentID)
            Dim links = New History().GetPictureURLs(_s.RestURL, _s.Token, result.Response.HistoryID.Value)
            Dim downloaded As New MemoryStream()
            Call New RentManagerAPIHelper().GetRentManagerFileAsMemoryStream(links.ReturnDataAsString, _s.Token, downloaded)
            ' Each note's file must equal its own tenant's bytes, so a swap between the two
            ' tenants would fail here.
            Assert.Equal(letters(result.Request.MetaTag), downloaded.ToArray())
        Next
    End Function

    ' Job 28: a service issue created for a user and a work order on it, both read back.
    <Fact>
    Public Sub ServiceIssueIsCreatedAndReadWithItsWorkOrder()
        Dim user = _s.Post("Users", New With {.Username = Unique("tech"), .Name = "Tech"})
        Dim vendor = _s.Post("Vendors", New With {.Name = Unique("Plumbing Co "), .IsActive = True})
        ' Status, category and priority ids of 1 are passed as posted. The due date and assigned
        ' user come from this test's data.
        Dim issue As New ServiceManager With {.Title = Unique("Leaking tap "), .Description = "Kitchen", .AssignedToUserID = CInt(user("UserID")),
                                              .DueDate = New Date(2026, 3, 10), .StatusID = 1, .CategoryID = 1, .PriorityID = 1}

        Dim created = issue.CreateServiceIssue(_s.RestURL, _s.Token)
        ' The new issue id is found at any depth of the reply, as with the history notes above.
        Dim issueID = CInt(JToken.Parse(created.ReturnDataAsJSON).SelectToken("$..ServiceManagerIssueID"))
        ' The work order is priced at 2 units, with a unit cost of 3.5 and a unit price of 5.
        Dim workOrder As New ServiceManagerWorkOrder With {.ServiceManagerIssueID = issueID, .PayeeAccountID = CInt(vendor("VendorID")),
                                                           .Description = "Washer", .Quantity = 2D, .Cost = 3.5D, .Price = 5D}
        Dim ordered = workOrder.AddWorkOrderToServiceIssue(_s.RestURL, _s.Token)
        ' Issues are read by the assigned user. The new issue's title must be the only one, since
        ' the user is new.
        Dim forUser = issue.GetServiceIssuesForUsers(_s.RestURL, _s.Token, New List(Of Users) From {New Users With {.UserID = CInt(user("UserID"))}})
        Dim workOrders = workOrder.GetWorkOrdersForServiceIssue(_s.RestURL, _s.Token, issueID)

        Assert.Equal(0, created.ReturnCode)
        Assert.Equal(0, ordered.ReturnCode)
        Assert.Equal(issue.Title, CStr(Assert.Single(JArray.Parse(forUser.ReturnDataAsJSON))("Title")))
        Dim row = Assert.Single(workOrders.Rows.Cast(Of DataRow))
        ' The row gives totals, not unit amounts: cost 2 x 3.5 = 7 and price 2 x 5 = 10.
        Assert.Equal(7D, CDec(row("Cost")))
        Assert.Equal(10D, CDec(row("Price")))
        ' The Vendor column is the payee vendor's name.
        Assert.Equal(CStr(vendor("Name")), CStr(row("Vendor")))
    End Sub

    ' Job 28: service issues listed from the Rent Manager database with the filter's defaults (any status, any user).
    <Fact>
    Public Sub ServiceIssuesAreListedWithTheFiltersDefaults()
        ' Each key comes from NewId because these rows are inserted straight into the database.
        Dim statusID = _s.NewId(), categoryID = _s.NewId(), priorityID = _s.NewId(), userID = _s.NewId(), issueID = _s.NewId()
        _s.RmDbExecute("INSERT INTO servicemanagerstatuses (ServiceManagerStatusID, Name) VALUES (@p0, 'Waiting')", statusID)
        _s.RmDbExecute("INSERT INTO servicemanagercategories (ServiceManagerCategoryID, Name) VALUES (@p0, 'Plumbing')", categoryID)
        _s.RmDbExecute("INSERT INTO servicemanagerpriorities (ServiceManagerPriorityID, Name) VALUES (@p0, 'High')", priorityID)
        _s.RmDbExecute("INSERT INTO users (UserID, UserName) VALUES (@p0, 'dee')", userID)
        ' The issue refers to the status, category, priority and user inserted above, which the
        ' listing must join to their names.
        _s.RmDbExecute("INSERT INTO servicemanagerissues (ServiceManagerIssueID, Title, ServiceManagerStatusID, ServiceManagerCategoryID, ServiceManagerPriorityID, AssignedToUserID) " &
                       "VALUES (@p0, 'Drain', @p1, @p2, @p3, @p4)", issueID, statusID, categoryID, priorityID, userID)

        Dim issues = New ServiceManager().GetServiceIssuesForFilter(_s.RmDb, 0, 0, 0, 0)

        ' Issues from other tests are also listed, so this row is picked out by its issue id.
        Dim row = issues.Rows.Cast(Of DataRow).Single(Function(r) CInt(r("ServiceManagerIssueID")) = issueID)
        Assert.Equal("Waiting", CStr(row("Status")))
        Assert.Equal("dee", CStr(row("User")))
    End Sub

    ' Job 28: open projects with their closed and total service issues, read from the Rent Manager database; closed
    ' projects are left out.
    <Fact>
    Public Sub ProjectsComeWithTheirIssueProgressFromTheRentManagerDatabase()
        Dim open = _s.NewId(), closed = _s.NewId()
        ' The project's name includes its id, so it is unique and can be compared exactly.
        Dim name = "Roof " & open.ToString()
        _s.RmDbExecute("INSERT INTO servicemanagerprojects (ServiceManagerProjectID, Name, IsClosed, CreateDate) VALUES (@p0, @p2, 0, '2026-01-05'), (@p1, @p3, 1, '2025-01-05')",
                       open, closed, name, "Old " & name)
        ' The open project has one closed and one open issue. The third issue belongs to the
        ' closed project.
        _s.RmDbExecute("INSERT INTO servicemanagerissues (Title, IsClosed, ServiceManagerProjectID) VALUES ('Shingles', 1, @p0), ('Gutters', 0, @p0), ('Old', 1, @p1)", open, closed)

        Dim projects = New Project().GetProjectsWithProgress(_s.RmDb)

        ' The closed project must be missing from the list.
        Assert.DoesNotContain(projects.Rows.Cast(Of DataRow), Function(r) CInt(r("ServiceManagerProjectID")) = closed)
        Dim row = projects.Rows.Cast(Of DataRow).Single(Function(r) CInt(r("ServiceManagerProjectID")) = open)
        Assert.Equal(name, CStr(row("Name")))
        ' One of the open project's two issues is closed, giving CompleteWO 1 and TotalWO 2.
        Assert.Equal(1, CInt(row("CompleteWO")))
        Assert.Equal(2, CInt(row("TotalWO")))
    End Sub

    ' Job 28: technicians' hours in a date range, billed per vendor at each technician's rate, from the Rent Manager
    ' database; the management company's own vendor and hours outside the range are left out.
    <Fact>
    Public Sub TechTimesAreBilledPerVendorAtEachTechniciansRate()
        Dim rateField = _s.NewId(), vendorField = _s.NewId()
        Dim contractor = _s.NewId(), company = _s.NewId()
        Dim ann = _s.NewId(), bob = _s.NewId(), cy = _s.NewId(), issue = _s.NewId()
        ' Two accounts of type 3: the contractor, and the company account passed below as the
        ' vendor to leave out.
        _s.RmDbExecute("INSERT INTO accounts (AccountID, AccountType, Name) VALUES (@p0, 3, @p2), (@p1, 3, 'Our Company')", contractor, company, "Contractor " & contractor.ToString())
        _s.RmDbExecute("INSERT INTO users (UserID, UserName) VALUES (@p0, 'ann'), (@p1, 'bob'), (@p2, 'cy')", ann, bob, cy)
        ' The first field holds each user's rate and the second holds their vendor: ann at 40 and
        ' bob at 25.5 bill to the contractor, while cy at 30 bills to the company.
        _s.RmDbExecute("INSERT INTO userdefinedvalues (UserDefinedFieldID, EntityKeyID, UDFValue) VALUES " &
                       "(@p0, @p2, '40'), (@p1, @p2, @p5), (@p0, @p3, '25.5'), (@p1, @p3, @p5), (@p0, @p4, '30'), (@p1, @p4, @p6)",
                       rateField, vendorField, ann, bob, cy, contractor.ToString(), company.ToString())
        _s.RmDbExecute("INSERT INTO servicemanagerissues (ServiceManagerIssueID, Title) VALUES (@p0, 'Boiler')", issue)
        ' The hours are ann 2.5 on March 2, bob 2 on March 31, cy 1 on March 3, and ann 1 on April
        ' 1.
        _s.RmDbExecute("INSERT INTO servicemanagertechtimes (ServiceManagerIssueID, UserID, CheckInTime, CheckOutTime, Hours) VALUES " &
                       "(@p0, @p1, '2026-03-02 08:00', '2026-03-02 10:30', 2.5), (@p0, @p2, '2026-03-31 09:00', '2026-03-31 11:00', 2), " &
                       "(@p0, @p3, '2026-03-03 08:00', '2026-03-03 09:00', 1), (@p0, @p1, '2026-04-01 08:00', '2026-04-01 09:00', 1)",
                       issue, ann, bob, cy)

        ' The range is 2026-03-01 to 2026-03-31, with the two field ids that hold rate and vendor.
        ' The company's account is passed as the vendor to leave out.
        Dim byVendor = New ServiceManagerTechTimes().GetTechTimesForDateRangeByVendor(_s.RmDb, New Date(2026, 3, 1), New Date(2026, 3, 31), rateField, vendorField, company)

        Dim row = Assert.Single(byVendor.Rows.Cast(Of DataRow))
        Assert.Equal(contractor, CInt(row("VendorID")))
        ' 2.5 + 2 = 4.5 hours. Cy's hour bills to the left-out company and ann's April hour falls
        ' outside the range. Bob's 09:00 check-in on March 31 still counts, so the end date covers
        ' that whole day.
        Assert.Equal(4.5D, CDec(row("Hours")))
        ' 2.5 x 40 = 100 plus 2 x 25.5 = 51 gives 151.
        Assert.Equal(151D, CDec(row("Amount")))
    End Sub

    ' Job 29: a make-ready assigned to a unit's lease shows as open on that unit; another unit has none.
    <Fact>
    Public Sub MakeReadyPostedForAUnitIsListedOpenForIt()
        Dim prop = _s.Post("Properties", New With {.Name = Unique("Cedar ")})
        Dim unit = _s.Post("Units", New With {.Name = "7A", .PropertyID = prop("PropertyID")})
        Dim otherUnit = _s.Post("Units", New With {.Name = "7B", .PropertyID = prop("PropertyID")})
        ' The lease moved out on 2026-02-28, and the make-ready below starts on 2026-03-01.
        Dim lease = _s.Post("Leases", New With {.UnitID = unit("UnitID"), .PropertyID = prop("PropertyID"), .MoveOutDate = "2026-02-28"})
        Dim makeReady As New MakeReady()

        ' A list of assignments is posted in one call; here there is a single make-ready for the
        ' unit and its lease.
        Dim posted = makeReady.CreateMakeReadies(_s.RestURL, _s.Token, New List(Of MakeReady.AssignMakeReadyPostModel) From {
            New MakeReady.AssignMakeReadyPostModel With {.UnitID = CInt(unit("UnitID")), .LeaseID = CInt(lease("LeaseID")), .StartDate = New Date(2026, 3, 1), .Comments = "Paint"}})
        Dim forUnit = makeReady.GetMakeReadiesForUnit(_s.RestURL, _s.Token, CInt(unit("UnitID")))
        Dim forOtherUnit = makeReady.GetMakeReadiesForUnit(_s.RestURL, _s.Token, CInt(otherUnit("UnitID")))

        Assert.Equal(0, posted.ReturnCode)
        Dim row = Assert.Single(forUnit.Rows.Cast(Of DataRow))
        Assert.Equal(CInt(lease("LeaseID")), CInt(row("LeaseID")))
        Assert.Equal(New Date(2026, 3, 1), CDate(row("StartDate")))
        ' A null CompletionDate is what marks the make-ready as open.
        Assert.True(IsDBNull(row("CompletionDate")))
        ' The other unit has no make-ready, so its table must be empty.
        Assert.Empty(forOtherUnit.Rows)
    End Sub

    ' Job 29: an inspection made from a template takes the template's areas; its action items are listed with their
    ' picture counts.
    <Fact>
    Public Sub InspectionFromATemplateListsItsActionItems()
        ' The template's single area holds two items. Sink is an action item with two attachments;
        ' Floor is not an action item.
        Dim template = _s.Post("InspectionTemplates", New With {.Name = Unique("Move-out "),
            .InspectionAreas = {New With {.Name = "Kitchen", .InspectionAreaItems = {
                New With {.Name = "Sink", .IsActionItem = True, .Status = "Damaged", .Note = "Leaks", .InspectionAreaItemAttachments = {New With {.FileID = 1}, New With {.FileID = 2}}},
                New With {.Name = "Floor", .IsActionItem = False, .Status = "Good", .Note = "", .InspectionAreaItemAttachments = New Object() {}}}}}})
        Dim inspection As New Inspection With {.Description = "Unit 7A move-out", .InspectionDate = New Date(2026, 3, 3), .ScheduledDate = New Date(2026, 3, 3)}

        ' The inspection is created from the template's id and takes the template's areas and
        ' items.
        Dim created = inspection.CreateInspectionForTemplate(_s.RestURL, _s.Token, CInt(template("InspectionTemplateID")))
        Dim inspectionID = CInt(JToken.Parse(created.ReturnDataAsJSON).SelectToken("$..InspectionID"))
        Dim items = inspection.GetInspectionItemsForInspection(_s.RestURL, _s.Token, inspectionID)

        Assert.Equal(0, created.ReturnCode)
        ' Only action items are listed, so Floor is left out and Sink is the single row.
        Dim row = Assert.Single(items.Rows.Cast(Of DataRow))
        Assert.Equal("Kitchen", CStr(row("Area")))
        Assert.Equal("Sink", CStr(row("Item")))
        ' Pics counts the item's two attachments.
        Assert.Equal(2, CInt(row("Pics")))
    End Sub

    ' Job 30: charges posted for a tenant and read back for that tenant.
    <Fact>
    Public Sub ChargesAreCreatedAndReadForATenant()
        Dim tenant = _s.Post("Tenants", New With {.FirstName = "Dee", .LastName = "Hart", .Status = "Current"})
        Dim tenantID = CInt(tenant("TenantID"))
        Dim mailing = _s.Post("ChargeTypes", New With {.Name = Unique("Mailing "), .Description = "Certified mail", .IsActive = True})
        Dim charge As New Charge()

        ' A single tenant charge of 8.45 is posted for the new charge type.
        Dim created = charge.CreateCharges(_s.RestURL, _s.Token, New List(Of Charge) From {
            New Charge With {.AccountID = tenantID, .AccountType = Charge.AccountTypeTenant, .ChargeTypeID = CInt(mailing("ChargeTypeID")), .Amount = 8.45D,
                             .TransactionDate = New Date(2026, 3, 5), .Comment = "Certified letter"}})
        ' The charges are filtered to this tenant's account, with charge type details included.
        Dim read = charge.GetCharges(_s.RestURL, _s.Token, New Charge.ChargeFilterParameters With {
            .AccountType = RentManagerEntityType.Tenant, .AccountIDs = New List(Of Integer) From {tenantID}, .IncludeChargeTypeInfo = True, .IsFullyAllocated = True})

        Assert.Equal(0, created.ReturnCode)
        Dim saved = Assert.Single(read.ValueList)
        Assert.Equal(8.45D, saved.Amount)
        Assert.Equal(CInt(mailing("ChargeTypeID")), saved.ChargeTypeID)
        Assert.Equal("Certified letter", saved.Comment)
    End Sub

    ' Job 30: a bill with its detail lines, posted for a vendor and answered with the details tied to the new bill.
    <Fact>
    Public Sub BillIsCreatedWithItsDetails()
        Dim vendor = _s.Post("Vendors", New With {.Name = Unique("Mail house "), .IsActive = True})
        Dim bill As New Bill With {.AccountID = CInt(vendor("VendorID")), .Reference = Unique("C2M-"), .Amount = 12.5D,
                                   .TransactionDate = New Date(2026, 3, 5), .PostDate = New Date(2026, 3, 5), .DueDate = New Date(2026, 4, 4)}
        ' The detail lines total 10 + 2.5 = 12.5, the bill's Amount.
        bill.BillDetails.Add(New BillDetail With {.PropertyID = 1, .GLAccountID = 5100, .Amount = 10D, .Comment = "Postage"})
        bill.BillDetails.Add(New BillDetail With {.PropertyID = 1, .GLAccountID = 5110, .Amount = 2.5D, .Comment = "Printing"})

        ' ReturnBillDetails asks for the saved details in the reply, which the assertions below
        ' read.
        Dim created = bill.Create(_s.RestURL, _s.Token, ReturnBillDetails:=True)

        Assert.Equal(0, created.ReturnCode)
        Dim answer = JToken.Parse(created.ReturnDataAsJSON)
        ' The reply may be an array or a single object, so the first element is taken when it is
        ' an array.
        Dim saved = If(TypeOf answer Is JArray, answer(0), answer)
        Dim details = CType(saved("BillDetails"), JArray)
        Assert.Equal(2, details.Count)
        ' Every detail line must carry the new bill's id.
        Assert.All(details, Sub(d) Assert.Equal(CInt(saved("BillID")), CInt(d("BillID"))))
        Assert.Equal(12.5D, details.Sum(Function(d) CDec(d("Amount"))))
    End Sub

    ' Job 30: an invoice with its lines posted to the service's own Rent Manager, then its report as a PDF link.
    <Fact>
    Public Sub InvoiceIsCreatedAndItsReportLinked()
        ' The report record is posted first so the GetReport call below has a report named Invoice
        ' to run.
        _s.Post("Reports", New With {.ReportID = 644, .Name = "Invoice"})
        Dim client = _s.Post("Tenants", New With {.FirstName = "Client", .LastName = "Co", .Name = "Client Co", .Status = "Current"})
        ' The two detail lines are 8.5 x 2 and 1.25 x 2. The MetaTag is unique per run.
        Dim invoice As New Invoice With {.AccountID = CInt(client("TenantID")), .PropertyID = 1, .InvoiceDate = New Date(2026, 3, 1), .DueDate = New Date(2026, 3, 31),
                                         .Comment = "March mailing", .MetaTag = Unique("inv-"),
                                         .InvoiceDetails = New List(Of InvoiceDetail) From {
                                             New InvoiceDetail With {.ChargeTypeID = 4, .Comment = "Certified letters", .UnitCost = 8.5D, .Quantity = 2D},
                                             New InvoiceDetail With {.ChargeTypeID = 5, .Comment = "Margin", .UnitCost = 1.25D, .Quantity = 2D}}}

        Dim created = invoice.Create(_s.RestURL, _s.Token, ReturnInvoiceDetails:=True)
        Dim answer = JToken.Parse(created.ReturnDataAsJSON)
        ' As with the bill, the reply is handled whether it is an array or a single object.
        Dim saved = If(TypeOf answer Is JArray, answer(0), answer)
        Dim report = invoice.GetReport(_s.RestURL, _s.Token, CInt(saved("InvoiceID")))

        Assert.Equal(0, created.ReturnCode)
        Assert.All(saved("InvoiceDetails"), Sub(d) Assert.Equal(CInt(saved("InvoiceID")), CInt(d("InvoiceID"))))
        Assert.Equal(0, report.ReturnCode)
        Dim pdf As New MemoryStream()
        ' ReturnDataAsString holds a JSON string. Parsing it and calling ToString gives the bare
        ' link without JSON quotes.
        Call New RentManagerAPIHelper().GetRentManagerFileAsMemoryStream(JToken.Parse(report.ReturnDataAsString).ToString(), _s.Token, pdf)
        ' A PDF file starts with the four bytes "%PDF".
        Assert.Equal("%PDF", Encoding.ASCII.GetString(pdf.ToArray(), 0, 4))
    End Sub

    ' Job 30: a bill's due date from its term: the term's day of the next month (December into January), or the
    ' term's net days; an unknown term leaves the date as it is.
    <Fact>
    Public Sub BillDueDateFollowsTheTerm()
        ' This term sets a day of the month, 15. The next term sets 30 net days instead.
        Dim monthDay = _s.Post("Terms", New With {.Name = Unique("15th "), .IsActive = True, .MonthDay = 15, .NetDays = 0, .NetMonths = 0})
        Dim netDays = _s.Post("Terms", New With {.Name = Unique("Net 30 "), .IsActive = True, .MonthDay = 0, .NetDays = 30, .NetMonths = 0})
        Dim terms As New BillTerms()

        ' A bill dated 2026-12-20 falls due on the 15th of the next month, which crosses into the
        ' next year: 2027-01-15.
        Assert.Equal(New Date(2027, 1, 15), terms.GetDueDateForTerm(_s.RestURL, _s.Token, New Date(2026, 12, 20), CInt(monthDay("TermID"))))
        ' 2026-03-05 plus 30 days is 2026-04-04: 26 days to March 31, then 4 more.
        Assert.Equal(New Date(2026, 4, 4), terms.GetDueDateForTerm(_s.RestURL, _s.Token, New Date(2026, 3, 5), CInt(netDays("TermID"))))
        ' 987654321 is an id this test never posts, so the date comes back unchanged.
        Assert.Equal(New Date(2026, 3, 5), terms.GetDueDateForTerm(_s.RestURL, _s.Token, New Date(2026, 3, 5), 987654321))
    End Sub

    ' Job 30: the service's own property becomes a vendor in the client's Rent Manager, with the property's primary
    ' address, e-mail and phone and the first address and phone types by sort order.
    <Fact>
    Public Sub ServicePropertyBecomesAVendorInTheClientsRentManager()
        Dim name = Unique("Alvinex Mail Services ")
        ' The property carries the primary address, e-mail and phone the new vendor is expected to
        ' copy.
        Dim prop = _s.Post("Properties", New With {.Name = name, .ShortName = "ALVX", .Email = "billing@alvinex.test", .TaxID = "11-111",
            .Addresses = {New With {.AddressTypeID = 1, .Address = "500 Mail Rd, Columbus, OH 43004", .Street = "500 Mail Rd", .City = "Columbus", .State = "OH", .PostalCode = "43004", .IsPrimary = True}},
            .PhoneNumbers = {New With {.PhoneNumberTypeID = 1, .PhoneNumber = "(614) 555-0100", .Extension = "", .StrippedPhoneNumber = "6145550100", .IsPrimary = True}}})
        ' Sort orders below those of any types stored before, so these come first however often the stand-in was used.
        Dim first = {"Vendors/AddressTypes", "Vendors/PhoneNumberTypes"}.SelectMany(Function(path) CType(_s.Get(path), JArray)) _
                        .Select(Function(t) CInt(If(t("SortOrder"), 0))).DefaultIfEmpty(0).Min() - 10
        ' Billing sits one above Remit, so choosing the lowest sort order must pick Remit, as the
        ' assertion on AddressTypeID expects.
        _s.Post("AddressTypes", New With {.Name = "Billing", .ParentType = "Vendor", .SortOrder = first + 1})
        Dim remit = _s.Post("AddressTypes", New With {.Name = "Remit", .ParentType = "Vendor", .SortOrder = first})
        Dim office = _s.Post("PhoneNumberTypes", New With {.Name = "Office", .ParentType = "Vendor", .SortOrder = first})

        ' The same URL and token are passed for both Rent Manager connections, so the property is
        ' read from, and the vendor written to, the same data.
        Dim created = New PFAdminSystem().CreateAlvinexVendorForClient(_s.RestURL, _s.Token, _s.RestURL, _s.Token, CInt(prop("PropertyID")))

        Assert.Equal(0, created.ReturnCode)
        ' On success, ReturnDataAsString holds the vendor's name, which is the property's name.
        Assert.Equal(name, created.ReturnDataAsString)
        ' The name contains spaces, so it is escaped before being put into the filter query. The
        ' embeds bring back addresses, contact and phone numbers in one read.
        Dim vendor = Assert.Single(CType(_s.Get($"Vendors?filters=Name,eq,{Uri.EscapeDataString(name)}&embeds=Addresses,Contact,Contact.PhoneNumbers"), JArray))
        ' The vendor's payment method is expected to be ACH; the property does not supply one.
        Assert.Equal("ACH", CStr(vendor("PaymentMethod")))
        Dim address = Assert.Single(vendor("Addresses"))
        Assert.Equal(CInt(remit("AddressTypeID")), CInt(address("AddressTypeID")))
        Assert.Equal("500 Mail Rd", CStr(address("Street")))
        ' The property's e-mail ends up on the vendor's contact.
        Assert.Equal("billing@alvinex.test", CStr(vendor("Contact")("Email")))
        Assert.Equal(CInt(office("PhoneNumberTypeID")), CInt(vendor("Contact")("PhoneNumbers")(0)("PhoneNumberTypeID")))
    End Sub

    ' Job 30: a vendor found by its exact name, an ampersand in it.
    <Fact>
    Public Sub VendorIsFoundByANameWithAnAmpersand()
        ' An unescaped "&" in a query string ends the value at that character, so the lookup must
        ' send the whole name to find this vendor.
        Dim name = Unique("Smith & Sons ")
        Dim vendor = _s.Post("Vendors", New With {.Name = name, .IsActive = True})

        Dim found = New Vendor().FindVendorByName(_s.RestURL, _s.Token, name)

        Assert.Equal(CInt(vendor("VendorID")), found.VendorID)
    End Sub

    ' Job 33: a letter template run for two tenants gives one merged PDF per tenant behind its file link; a run with
    ' nobody to write to is refused.
    <Fact>
    Public Sub LetterTemplateRunsToAPdfPerTenant()
        Dim first = _s.Post("Tenants", New With {.FirstName = "Ivy", .LastName = "Lane", .Name = "Ivy Lane", .Status = "Current"})
        Dim second = _s.Post("Tenants", New With {.FirstName = "Om", .LastName = "Diaz", .Name = "Om Diaz", .Status = "Current"})
        ' The body's placeholders are filled per tenant. "Customer" is the letter template type.
        Dim template = _s.Post("LetterTemplates", New With {.Name = Unique("Rent increase "), .LetterTemplateType = "Customer", .Body = "Dear {{FirstName}} {{LastName}},"})
        Dim recipients = {first, second}.Select(Function(t) New LetterRecipients With {.LetterRecipientID = CInt(t("TenantID"))}).ToList()
        Dim letters As New Letters()

        ' Both recipients go in a single run, so one response is expected, holding a JSON list
        ' with an entry per tenant.
        Dim runs = letters.RunLetterTemplates(_s.RestURL, _s.Token, recipients, CInt(template("LetterTemplateID")), RentManagerAPIHelper.GetOptionsReturnType.ReturnTypePDFUrl, Guid.NewGuid())

        Dim run = Assert.Single(runs)
        Assert.Equal(0, run.ReturnCode)
        Dim results = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of RunLetterTemplateResponse))(run.ReturnDataAsJSON)
        ' Sorting the EntityKeyIDs makes the check independent of the order in which the entries
        ' come back.
        Assert.Equal({CInt(first("TenantID")), CInt(second("TenantID"))}, results.Select(Function(r) r.EntityKeyID).OrderBy(Function(i) i).ToArray())
        Dim pdf As New MemoryStream()
        ' The first entry's first file link is downloaded with the same token to check that it
        ' serves a PDF.
        Dim download = New RentManagerAPIHelper().GetRentManagerFileAsMemoryStream(results(0).FileLinks(0).URL, _s.Token, pdf)
        Assert.Equal(0, download.ReturnCode)
        Assert.Equal("%PDF", Encoding.ASCII.GetString(pdf.ToArray(), 0, 4))
        ' An empty recipient list throws ArgumentException instead of sending a request.
        Assert.Throws(Of ArgumentException)(Sub() letters.RunLetterTemplates(_s.RestURL, _s.Token, New List(Of LetterRecipients), CInt(template("LetterTemplateID")),
                                                                             RentManagerAPIHelper.GetOptionsReturnType.ReturnTypePDFUrl, Guid.NewGuid()))
    End Sub

    ' Job 33: a statement template run through its report for two tenants, one statement file each; a template
    ' without recipients is refused.
    <Fact>
    Public Sub StatementTemplateRunsOneStatementPerTenant()
        Dim first = _s.Post("Tenants", New With {.FirstName = "Eve", .LastName = "Moss", .Name = "Eve Moss", .Status = "Current"})
        Dim second = _s.Post("Tenants", New With {.FirstName = "Gus", .LastName = "Hale", .Name = "Gus Hale", .Status = "Current"})
        ' The report declares StartDate and EndDate parameters, and the custom form links to it
        ' through SystemReportID.
        Dim report = _s.Post("Reports", New With {.Name = Unique("Tenant Statement "),
                                                  .ReportParameters = {New With {.ReportParameter = New With {.Name = "StartDate"}}, New With {.ReportParameter = New With {.Name = "EndDate"}}}})
        Dim form = _s.Post("CustomForms", New With {.Name = "Statement", .SystemReportID = report("ReportID")})
        Dim recipients = {first, second}.Select(Function(t) New LetterRecipients With {.LetterRecipientID = CInt(t("TenantID"))}).ToList()
        Dim statements As New Statements()

        ' The run covers 2026-01-01 to 2026-01-31 with the label "January" and all four flags off,
        ' returning PDF links.
        Dim runs = statements.RunStatementTemplate(_s.RestURL, _s.Token, recipients, CInt(form("CustomFormID")), New Date(2026, 1, 1), New Date(2026, 1, 31),
                                                   "January", False, False, False, False, RentManagerAPIHelper.GetOptionsReturnType.ReturnTypePDFUrl, Guid.NewGuid())

        Dim run = Assert.Single(runs)
        Assert.Equal(0, run.ReturnCode)
        ' The single run's reply is one object naming the report, with one URL entry per tenant.
        Dim result = Newtonsoft.Json.JsonConvert.DeserializeObject(Of RunLetterStatementResponse)(run.ReturnDataAsJSON)
        Assert.Equal(CInt(report("ReportID")), result.ReportID)
        Assert.Equal({CInt(first("TenantID")), CInt(second("TenantID"))}, result.URLs.Select(Function(u) u.FileLinks(0).EntityKeyID).OrderBy(Function(i) i).ToArray())
        ' An empty recipient list throws ArgumentException, as with the letter run.
        Assert.Throws(Of ArgumentException)(Sub() statements.RunStatementTemplate(_s.RestURL, _s.Token, New List(Of LetterRecipients), CInt(form("CustomFormID")),
                                                   New Date(2026, 1, 1), New Date(2026, 1, 31), "", False, False, False, False,
                                                   RentManagerAPIHelper.GetOptionsReturnType.ReturnTypePDFUrl, Guid.NewGuid()))
    End Sub

    ' Job 33: the tenant document packets and the letters of one packet in their order.
    <Fact>
    Public Sub DocumentPacketListsItsLettersInOrder()
        Dim notice = _s.Post("LetterTemplates", New With {.Name = Unique("Notice "), .LetterTemplateType = "Customer", .Description = "Notice to vacate", .SortOrder = 1})
        Dim cover = _s.Post("LetterTemplates", New With {.Name = Unique("Cover "), .LetterTemplateType = "Customer", .Description = "Cover letter", .SortOrder = 2})
        ' Inside the packet the cover has SortOrder 1 and the notice SortOrder 2, the reverse of
        ' the templates' own order. The expected order, cover then notice, therefore follows the
        ' packet.
        Dim packet = _s.Post("DocumentPackets", New With {.Name = Unique("Move-out packet "), .ParentType = 1, .DocumentPacketType = "Letters", .SortOrder = 1,
                                                          .Documents = {New With {.LetterTemplateID = notice("LetterTemplateID"), .SortOrder = 2},
                                                                        New With {.LetterTemplateID = cover("LetterTemplateID"), .SortOrder = 1}}})
        ' This packet's ParentType is 2, and the tenant packet list must leave it out.
        _s.Post("DocumentPackets", New With {.Name = Unique("Owner packet "), .ParentType = 2})
        Dim packets As New DocumentPackets()

        Dim forTenants = packets.GetDocumentPackets(_s.RestURL, _s.Token, Letters.LetterTemplateTypes.LetterTemplateTypeTenant)
        Dim packetLetters = packets.GetDocumentPacketLetters(_s.RestURL, _s.Token, CInt(packet("DocumentPacketID")))

        Assert.Contains(forTenants.Rows.Cast(Of DataRow), Function(r) CInt(r("DocumentPacketID")) = CInt(packet("DocumentPacketID")))
        Assert.DoesNotContain(forTenants.Rows.Cast(Of DataRow), Function(r) CStr(r("Name")).StartsWith("Owner packet"))
        ' The letters are listed by their names, in the packet's order.
        Assert.Equal({CStr(cover("Name")), CStr(notice("Name"))}, packetLetters.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))).ToArray())
    End Sub

    ' Job 34: a text to a tenant goes to each of its contacts' text-ready numbers only.
    <Fact>
    Public Sub TextIsSentToTheTenantsTextReadyNumbers()
        Dim tenant = _s.Post("Tenants", New With {.FirstName = "Ana", .LastName = "Cruz", .Name = "Ana Cruz", .Status = "Current"})
        Dim tenantID = CInt(tenant("TenantID"))
        ' The contact has two numbers, and only the first is text-ready.
        _s.Post("Contacts", New With {.TenantID = tenantID, .ParentID = tenantID, .ParentType = "Tenant", .FirstName = "Ana", .LastName = "Cruz", .IsPrimary = True,
                                      .PhoneNumbers = {New With {.PhoneNumber = "(937) 555-0101", .StrippedPhoneNumber = "9375550101", .IsPrimary = True, .IsTextReady = True},
                                                       New With {.PhoneNumber = "(937) 555-0199", .StrippedPhoneNumber = "9375550199", .IsPrimary = False, .IsTextReady = False}}})

        ' TextableNumbersOnly limits sending to the text-ready number, so exactly one text is
        ' sent.
        Dim sent = New Tenants().SendText(_s.RestURL, _s.Token, tenantID, "Your package arrived.", TextableNumbersOnly:=True)

        Dim result = Assert.Single(sent)
        Assert.Equal(0, result.PFDataRsp.ReturnCode)
        ' The result shows the formatted number. The stored conversation holds the stripped
        ' digits, as the check below shows.
        Assert.Equal("(937) 555-0101", result.PhoneNumber)
        ' The conversations are read back by the tenant's id to confirm the text was stored once
        ' with its message.
        Dim texts = CType(_s.Get($"TextMessagingConversations?filters=ParentID,eq,{tenantID}"), JArray)
        Dim text = Assert.Single(texts)
        Assert.Equal("9375550101", CStr(text("PhoneNumber")))
        Assert.Equal("Your package arrived.", CStr(text("Message")))
    End Sub

    ' Job 34: an e-mail sent through Rent Manager; a bad token is refused.
    <Fact>
    Public Sub EmailIsSentThroughRentManager()
        ' A unique subject lets the stored e-mail be found among those from other tests and runs.
        Dim subject = Unique("Your statement ")
        Dim email As New Emails With {.ToAddresses = "tenant@example.test", .FromAddress = "office@example.test", .FromName = "Office",
                                      .Subject = subject, .BodyText = "<p>Attached.</p>", .IsHTML = True}

        Dim sent = email.SendEmail(_s.RestURL, _s.Token)
        ' A refused token is expected to give ReturnCode -3.
        Dim refused = email.SendEmail(_s.RestURL, "not-a-token")

        Assert.Equal(0, sent.ReturnCode)
        Assert.Equal(-3, refused.ReturnCode)
        ' Among all stored e-mails, exactly one must have this subject, so the refused call stored
        ' nothing.
        Dim stored = Assert.Single(CType(_s.Get("Emails"), JArray).Where(Function(e) CStr(e("Subject")) = subject))
        Assert.Equal("tenant@example.test", CStr(stored("ToAddresses")))
    End Sub
End Class
