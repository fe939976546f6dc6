/*
 * Stores records through StandIns.Post, then reads them back through the library's entity methods.
 * Recurring charges are filtered by charge type and an optional active date, with their charge
 * type and tenant attached. A charge type and an invoice are read back by filter to check their
 * added fields.
 */
using System.Text.Json.Nodes;

namespace EvreRel.Tests;

/// <summary>
/// EvreRel's Rent Manager entities against the Rent Manager stand-in (stubs/Hosts), on records each test stores first.
/// </summary>
public class RentManagerTests
{
    /// <summary>
    /// Stores a charge type with a fixed description, amount 35.5, GL account 4105 and active flag.
    /// It returns the ChargeTypeID from the reply so that later filters and assertions can match on
    /// it.
    /// </summary>
    private static int StoreChargeType(string name) => (int)StandIns.Post("ChargeTypes", new JsonObject
    {
        ["Name"] = name, ["Description"] = "Monthly pet rent", ["DefaultAmount"] = 35.5m, ["GLAccountID"] = 4105, ["IsActive"] = true,
    })["ChargeTypeID"]!;

    // A charge is active on the date when FromDate is on or before it and ToDate on or after it or not set
    // ("FromDate,len,...;ToDate,gen,..."); with no date every charge of the filter comes back, each with its tenant.
    [Fact]
    public void GetRecurringCharges_KeepsTheChargesActiveOnTheDate_WithTheirChargeType()
    {
        // NewId gives the name a suffix for this test, so the Name assertion matches this test's
        // charge type.
        var name = "Pet rent " + StandIns.NewId();
        var chargeTypeID = StoreChargeType(name);
        var tenantID = (int)StandIns.Post("Tenants", new JsonObject { ["FirstName"] = "Ada", ["LastName"] = "Reyes" })["TenantID"]!;
        // Six charges around 15 June 2024. Those touching the date at either end, and the
        // open-ended one, count as active on that date; the one starting a day later and the one
        // ending a day earlier do not.
        foreach (var (comment, from, to) in new[]
                 {
                     ("whole year", "2024-01-01", "2024-12-31"), ("starts on the date", "2024-06-15", "2024-09-30"),
                     ("ends on the date", "2024-01-01", "2024-06-15"), ("open ended", "2024-01-01", null),
                     ("not started", "2024-06-16", null), ("ended", "2023-01-01", "2024-06-14"),
                 })
        {
            StandIns.Post("RecurringCharges", new JsonObject
            {
                ["EntityType"] = "Tenant", ["EntityKeyID"] = tenantID, ["Frequency"] = 1, ["ChargeTypeID"] = chargeTypeID,
                ["Amount"] = 35.5m, ["Comment"] = comment, ["FromDate"] = from, ["ToDate"] = to,
            });
        }
        // Limits the query to this test's charge type and asks for the charge type and the tenant
        // to come with each charge.
        var filter = new RecurringCharge.GetRecurringChargesParms { ChargeTypeIDs = [chargeTypeID], IncludeChargeType = true, IncludeTenant = true };

        // The first call has no ActiveAsOfDate, so all six charges come back.
        var all = new RecurringCharge().GetRecurringCharges(StandIns.RestURL, StandIns.Token, filter);
        // Setting the date on the same filter turns the second call into the active-on-date query.
        // The bounds are inclusive, so "starts on the date" and "ends on the date" are kept.
        filter.ActiveAsOfDate = new DateOnly(2024, 6, 15);
        var active = new RecurringCharge().GetRecurringCharges(StandIns.RestURL, StandIns.Token, filter);

        Assert.Equal(0, active.ReturnCode);
        Assert.Equal(6, all.ValueList.Count);
        Assert.Equal(["ends on the date", "open ended", "starts on the date", "whole year"], active.ValueList.Select(c => c.Comment).Order());
        // An open end comes back as a null ToDate.
        Assert.Null(active.ValueList.Single(c => c.Comment == "open ended").ToDate);
        // FromDate comes back as a DateTime at midnight of the stored date.
        Assert.Equal(new DateTime(2024, 6, 15), active.ValueList.Single(c => c.Comment == "starts on the date").FromDate);
        Assert.All(active.ValueList, c =>
        {
            Assert.Equal(chargeTypeID, c.ChargeType.ChargeTypeID);
            Assert.Equal(name, c.ChargeType.Name);
            Assert.Equal("Monthly pet rent", c.ChargeType.Description);
            Assert.Equal(35.5m, c.ChargeType.DefaultAmount);
            Assert.Equal(4105, c.ChargeType.GLAccountID);
            // IncludeTenant fills Tenants with the tenant the charge was stored under.
            Assert.Equal(tenantID, c.Tenants.TenantID);
        });
    }

    // The fields EvreRel adds to RenriBex's ChargeType and Invoice are read from Rent Manager's reply; the invoice goes
    // out through RenriBex's own Invoice.Create with its UnitID.
    [Fact]
    public void ChargeTypeAndInvoice_ReadTheirAddedFieldsFromRentManager()
    {
        var chargeTypeID = StoreChargeType("Mailing " + StandIns.NewId());
        var metaTag = "evrerel-" + StandIns.NewId();
        // Create posts the invoice, and its ReturnCode is checked below. The unique MetaTag lets
        // the later filter find only this invoice.
        var created = new Invoice
        {
            PropertyID = 12, AccountID = 34, UnitID = 56, MetaTag = metaTag, Comment = "Mailing",
            InvoiceDate = new DateTime(2024, 6, 1), DueDate = new DateTime(2024, 6, 30), SubTotal = 9.5m, TotalAmount = 9.5m,
        }.Create(StandIns.RestURL, StandIns.Token);
        var helper = new RenriBex.RentManagerAPIHelper();

        // Filters use the field,eq,value form to select one record by id or by MetaTag.
        var chargeType = helper.GetRentManagerData<ChargeType>(StandIns.RestURL, StandIns.Token, $"/ChargeTypes?filters=ChargeTypeID,eq,{chargeTypeID}");
        var invoice = helper.GetRentManagerData<Invoice>(StandIns.RestURL, StandIns.Token, $"/Invoices?filters=MetaTag,eq,{metaTag}");

        Assert.Equal(0, created.ReturnCode);
        var type = Assert.Single(chargeType.ValueList);
        Assert.Equal(chargeTypeID, type.ChargeTypeID);
        Assert.Equal(4105, type.GLAccountID);
        Assert.Equal(35.5m, type.DefaultAmount);
        Assert.True(type.IsActive);
        var read = Assert.Single(invoice.ValueList);
        // Reading UnitID and AccountID back shows that the added fields survive the round trip.
        Assert.Equal(56, read.UnitID);
        Assert.Equal(34, read.AccountID);
    }
}
