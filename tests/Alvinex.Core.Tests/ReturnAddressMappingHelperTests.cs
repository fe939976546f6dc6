/*
 * Tests MapAddresses, which maps each id to the return address to use. With the Recipient method,
 * each id gets a client record built from its fetched address when that address validates, and the
 * passed client otherwise. The Custom method fetches nothing, and a failed fetch gives a null map
 * along with the fetch's response.
 */
using Alvinex.Core.MailFuze;
using Alvinex.Core.Models.Common;
using Alvinex.Core.Models.SendMail;

namespace Alvinex.Core.Tests;

public class ReturnAddressMappingHelperTests
{
    private static readonly ClientInfo Client = new() { ClientID = 9, CompanyName = "Alvinex Client", Street1 = "1 Office Rd", City = "Austin", StateCode = "TX", PostalCode = "73301" };

    /// <summary>
    /// A minimal record with id, name and address, in the shape the Map projection reads.
    /// </summary>
    private record Property(int ID, string Name, Address Address);

    private static Task<CorePFDataResponse<Property>> Properties(params Property[] properties) =>
        Task.FromResult(new CorePFDataResponse<Property> { ReturnCode = 0, ValueList = properties.ToList() });

    /// <summary>
    /// Turns the fetched records into the (id, name, address) tuples that MapAddresses takes.
    /// </summary>
    private static IEnumerable<(int, string, Address)> Map(CorePFDataResponse<Property> r) =>
        r.ValueList.Select(p => (p.ID, p.Name, p.Address));

    [Fact]
    public async Task Recipient_method_uses_a_valid_property_address_and_falls_back_to_the_client_otherwise()
    {
        var valid = new Property(1, "Maple Court", new Address { Street = "12 Maple St", City = "Dallas", State = "TX", PostalCode = "75201-1234" });
        var badState = new Property(2, "Oak Row", new Address { Street = "3 Oak Ave", City = "Dallas", State = "XX", PostalCode = "75201" });
        // A four-digit postal code fails validation, while the nine-digit hyphenated form above
        // passes; state XX fails too.
        var badZip = new Property(3, "Elm Place", new Address { Street = "4 Elm Pl", City = "Dallas", State = "TX", PostalCode = "7520" });

        var (response, mapped) = await ReturnAddressMappingHelper.MapAddresses<Property>(
            Client, ReturnAddressMethod.Recipient, [1, 2, 3], _ => Properties(valid, badState, badZip), Map);

        Assert.Equal(0, response.ReturnCode);
        Assert.NotNull(mapped);
        Assert.True(mapped[1].IsRecAddress);
        // A valid address gives a client record with the property name as CompanyName and the
        // property's street and postal code, keeping ClientID 9.
        Assert.Equal(("Maple Court", "12 Maple St", "75201-1234", 9), (mapped[1].client.CompanyName, mapped[1].client.Street1, mapped[1].client.PostalCode, mapped[1].client.ClientID));
        Assert.False(mapped[2].IsRecAddress);
        // Assert.Same shows that the fallback is the passed ClientInfo instance itself.
        Assert.Same(Client, mapped[2].client);
        Assert.False(mapped[3].IsRecAddress);
        Assert.Same(Client, mapped[3].client);
    }

    [Fact]
    public async Task Other_methods_fetch_nothing_and_a_failed_fetch_gives_no_map()
    {
        var (_, custom) = await ReturnAddressMappingHelper.MapAddresses<Property>(
            Client, ReturnAddressMethod.Custom, [1], _ => throw new InvalidOperationException("not fetched"), Map);
        Assert.NotNull(custom);
        Assert.Empty(custom);

        var (failed, map) = await ReturnAddressMappingHelper.MapAddresses<Property>(
            Client, ReturnAddressMethod.Recipient, [1],
            _ => Task.FromResult(new CorePFDataResponse<Property> { ReturnCode = -2, ErrorMessage = "down" }), Map);
        // A non-zero ReturnCode gives a null map, and the returned response carries the fetch's
        // ErrorMessage.
        Assert.Null(map);
        Assert.Equal("down", failed.ErrorMessage);
    }
}
