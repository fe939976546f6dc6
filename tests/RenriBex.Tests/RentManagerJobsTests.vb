Imports Newtonsoft.Json.Linq

''' <summary>
''' RenriBex's data and services jobs against the Rent Manager stand-in (stubs/Hosts) and its database on MariaDB,
''' each on data the test stores there first.
''' </summary>
<Collection("StandIns")>
Public Class RentManagerJobsTests
    Private ReadOnly _s As StandIns

    Public Sub New(standIns As StandIns)
        _s = standIns
    End Sub

    Private Function Unique(prefix As String) As String
        Return prefix & _s.NewId().ToString()
    End Function

    ' Job 22: sign-in and roles.
    <Fact>
    Public Sub SignInGivesATokenThatReadsTheUsersRoles()
        Dim userName = Unique("manager")
        Dim user = _s.Post("Users", New With {.Username = userName, .Password = "s3cret", .Name = "Pat Manager"})
        Dim role = _s.Post("Roles", New With {.Name = "Leasing " & userName, .IsActive = True})
        _s.Post("UserRoles", New With {.UserID = user("UserID"), .RoleID = role("RoleID")})
        Dim security As New Security()

        Dim token = security.AuthenticateRentManagerUser(_s.RestURL, 1, userName, "s3cret")
        Dim roles = security.GetUserRoles(_s.RestURL, token, CInt(user("UserID")))

        Assert.False(String.IsNullOrEmpty(token))
        Dim row = Assert.Single(roles.Rows.Cast(Of DataRow))
        Assert.Equal(CInt(role("RoleID")), CInt(row("RoleID")))
        Assert.Equal(userName, CStr(row("UserName")))
        Assert.Equal("Leasing " & userName, CStr(row("LastName")))
        Assert.Equal(CInt(user("UserID")), security.GetUserIDForUserName(_s.RestURL, token, userName))
        Assert.Equal("", security.AuthenticateRentManagerUser(_s.RestURL, 1, userName, "wrong"))
    End Sub

    ' Job 23: the client's Rent Manager settings; a bad token gives no table.
    <Fact>
    Public Sub SystemPreferencesAreReadByNameAndABadTokenGivesNone()
        Dim name = Unique("LateFeeDays")
        _s.Post("SystemPreferences", New With {.Name = name, .Value = "5"})
        _s.Post("SystemPreferences", New With {.Name = Unique("Other"), .Value = "x"})
        Dim system As New PFDataSystem()

        Dim preferences = system.GetRentManagerSystemPreferences(_s.RestURL, _s.Token, name)
        Dim refused = system.GetRentManagerSystemPreferences(_s.RestURL, "not-a-token", name)

        Dim row = Assert.Single(preferences.Rows.Cast(Of DataRow))
        Assert.Equal("5", CStr(row("PreferenceValue")))
        Assert.Equal(0, refused.Columns.Count)
    End Sub

    ' Job 24: tenants searched by property with their addresses, then edited.
    <Fact>
    Public Sub TenantsAreFoundByPropertyAndEdited()
        Dim prop = _s.Post("Properties", New With {.Name = Unique("Oak Court "), .ShortName = "OAK"})
        Dim propertyID = CInt(prop("PropertyID"))
        Dim tenant = _s.Post("Tenants", New With {.FirstName = "Lee", .LastName = "Park", .Name = "Lee Park", .Status = "Current", .PropertyID = propertyID,
                                                  .Addresses = {New With {.AddressTypeID = 1, .Street = "1 Oak Ct", .City = "Dayton", .State = "OH", .PostalCode = "45402", .IsPrimary = True}}})
        _s.Post("Tenants", New With {.FirstName = "Other", .LastName = "Place", .Status = "Current", .PropertyID = propertyID + 100000})
        Dim displayID = _s.NewId()

        Dim found = New Tenants().GetTenants(_s.RestURL, _s.Token, New Tenants.GetTenantsParameters With {
            .PropertyIDs = New List(Of Integer) From {propertyID}, .IncludeAddressInfo = True})
        Dim edited = Assert.Single(found.ValueList)
        edited.TenantDisplayID = displayID
        Dim saved = edited.EditTenant(_s.RestURL, _s.Token, "TenantID,TenantDisplayID")
        Dim byDisplayID = edited.GetTenantForTenantDisplayID(_s.RestURL, _s.Token, displayID)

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
        Dim prop = _s.Post("Properties", New With {.Name = Unique("Elm Row "), .ShortName = "ELM", .Email = "office@elm.test",
                                                   .Addresses = {New With {.AddressTypeID = 2, .Street = "9 Side St", .City = "Troy", .State = "OH", .PostalCode = "45373", .IsPrimary = False},
                                                                 New With {.AddressTypeID = 1, .Street = "10 Elm Row", .City = "Dayton", .State = "OH", .PostalCode = "45402", .IsPrimary = True}}})
        Dim properties As New Properties()

        Dim table = properties.GetProperty(_s.RestURL, _s.Token, CInt(prop("PropertyID")), GetPrimaryAddress:=True)
        Dim unknown = properties.GetProperty(_s.RestURL, _s.Token, 987654321, GetPrimaryAddress:=True)

        Dim row = Assert.Single(table.Rows.Cast(Of DataRow))
        Assert.Equal("10 Elm Row", CStr(row("Street")))
        Assert.Equal("45402", CStr(row("PostalCode")))
        Assert.Equal("office@elm.test", CStr(row("Email")))
        Assert.Empty(unknown.Rows)
    End Sub

    ' Job 24: the units a tenant leases, read from the Rent Manager database.
    <Fact>
    Public Sub UnitsForATenantComeFromTheRentManagerDatabase()
        Dim propertyID = _s.NewId(), unitA = _s.NewId(), unitB = _s.NewId(), tenantID = _s.NewId()
        _s.RmDbExecute("INSERT INTO entities (EntityID, Name, ShortName) VALUES (@p0, 'Maple Flats', 'MAPLE')", propertyID)
        _s.RmDbExecute("INSERT INTO subentities (SubEntityID, EntityID, Name) VALUES (@p0, @p1, 'B2'), (@p2, @p1, 'A1')", unitB, propertyID, unitA)
        _s.RmDbExecute("INSERT INTO leases (LeaseID, CustomerID, UnitID, MoveInDate, MoveOutDate) VALUES (@p0, @p1, @p2, '2024-01-01', NULL), (@p3, @p1, @p4, '2020-01-01', '2021-01-01')",
                       _s.NewId(), tenantID, unitB, _s.NewId(), unitA)

        Dim units = New Units().GetUnitsForTenant(_s.RmDb, tenantID)

        Assert.Equal({"A1 (MAPLE)", "B2 (MAPLE)"}, units.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PropertyUnit"))).ToArray())
    End Sub
End Class
