/*
 * Checks the helpers that build query parameters and JSON bodies from the API models: which
 * properties are emitted, under which names, and how lists and enums are written. It also checks
 * the query values of the Includes enums.
 */
using Alvinex.Core.Enums.Rentvine;
using Alvinex.Core.Models.Rentvine.PostParameters;
using Alvinex.Core.Models.Rentvine.QueryParameters;
using Alvinex.Core.Utilities.Rentvine;
using System.Text.Json;

namespace Alvinex.Core.Tests;

public class RentvineUtilitiesTests
{
    [Fact]
    public void QueryParameters_take_json_names_join_includes_and_lists_and_number_enums()
    {
        // The strings after the object name the properties to emit. Includes becomes the
        // lower-camel key "includes", with its members' query values joined by commas.
        var lease = QueryParameterUtilities.ObjectToQueryParameters(
            new LeaseQueryParameters { Includes = [LeaseIncludes.Unit, LeaseIncludes.RentersInsuranceFile] }, "Includes");
        Assert.Equal("unit,rentersInsuranceFile", Assert.Single(lease, x => x.Key == "includes").Value);

        // PageSize is named but not set, so it is left out. ActiveFilter.All is written as its
        // number, -1, not its name.
        var owners = QueryParameterUtilities.ObjectToQueryParameters(
            new OwnerQueryParameters { IsActive = ActiveFilter.All, Page = 2 }, "IsActive", "Page", "PageSize");
        Assert.Equal(new Dictionary<string, string> { ["isActive"] = "-1", ["page"] = "2" }, owners);

        // PageSize is set but not named, so Single shows that only objectTypeIDs is emitted, with
        // the list joined as "1,4".
        var letters = QueryParameterUtilities.ObjectToQueryParameters(
            new MassLetterQueryParameters { ObjectTypeIDs = ["1", "4"], PageSize = 10 }, "ObjectTypeIDs");
        Assert.Equal("1,4", Assert.Single(letters).Value);
    }

    [Fact]
    public void QueryParameters_without_a_filter_take_every_set_property_and_null_gives_none()
    {
        // With no names given, every property that has a value is emitted and the unset ones are
        // left out.
        var all = QueryParameterUtilities.ObjectToQueryParameters(new FileQueryParameters { ObjectID = 7, PathID = 3 });
        Assert.Equal(new Dictionary<string, string> { ["objectID"] = "7", ["pathID"] = "3" }, all);
        // A null object gives an empty dictionary rather than an exception.
        Assert.Empty(QueryParameterUtilities.ObjectToQueryParameters(null!));
    }

    [Fact]
    public async Task JsonContent_holds_only_the_named_set_properties_under_their_json_names()
    {
        var note = new NotePostParameters
        {
            Note = "Mailed",
            ObjectID = "12",
            ObjectTypeID = NoteObjectTypeID.Lease,
            FileAttachments = ["f1"],
        };

        // Tags is named but unset, and ObjectID is set but not named, so neither one reaches the
        // body.
        var content = JsonUtilities.ToJsonContent(note, "FileAttachments", "Tags", "Note", "ObjectTypeID");

        Assert.Equal("application/json", content.Headers.ContentType!.MediaType);
        using var json = JsonDocument.Parse(await content.ReadAsStringAsync());
        var names = json.RootElement.EnumerateObject().Select(p => p.Name).OrderBy(n => n).ToArray();
        Assert.Equal(["fileAttachments", "note", "objectTypeID"], names);
        // The enum is written as its number, 4 for NoteObjectTypeID.Lease, not as a string.
        Assert.Equal(4, json.RootElement.GetProperty("objectTypeID").GetInt32());
        Assert.Equal("f1", json.RootElement.GetProperty("fileAttachments")[0].GetString());
    }

    [Fact]
    public void Every_includes_member_has_its_query_value()
    {
        Assert.Equal("file", FileIncludes.File.ToValue());
        Assert.Equal("portfolios", OwnerIncludes.Portfolios.ToValue());
        Assert.Equal("leases", TenantIncludes.Leases.ToValue());
        Assert.Equal("taxAdjustments", VendorIncludes.TaxAdjustments.ToValue());

        var leaseValues = Enum.GetValues<LeaseIncludes>().Select(x => x.ToValue()).ToList();
        // A distinct count equal to the total count means no two LeaseIncludes members share a
        // query value.
        Assert.Equal(leaseValues.Count, leaseValues.Distinct().Count());
        Assert.Equal("statementSetting", LeaseIncludes.StatementSetting.ToValue());
        // A value outside the enum's members throws ArgumentException.
        Assert.Throws<ArgumentException>(() => ((LeaseIncludes)999).ToValue());
    }
}
