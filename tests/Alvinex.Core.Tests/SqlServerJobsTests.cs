using Alvinex.Core.Services.ManageAmerica;
using Alvinex.Core.Services.Rentvine;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;

namespace Alvinex.Core.Tests;

/// <summary>
/// Alvinex.Core's own SQL on the SQL Server stand-in (stubs/SqlServer, schema database/schema.sql), reached through
/// the "DefaultConnection" connection string from ALVINEX_SQL (default 127.0.0.1:14330), on rows the tests insert.
/// </summary>
public class SqlServerJobsTests
{
    private static readonly string Sql = Environment.GetEnvironmentVariable("ALVINEX_SQL") is { Length: > 0 } value ? value
        : "Server=127.0.0.1,14330;Database=Alvinex;User ID=sa;Password=standin;Encrypt=False;TrustServerCertificate=True";

    private static readonly IConfiguration Configuration = new ConfigurationBuilder()
        .AddInMemoryCollection(new Dictionary<string, string?> { ["ConnectionStrings:DefaultConnection"] = Sql }).Build();

    // Ids of this run, so runs against a long-lived stand-in do not meet each other's rows.
    private readonly int _run = Random.Shared.Next(10_000, 90_000) * 100;

    private static void Insert(string statement, params object[] values)
    {
        using var connection = new SqlConnection(Sql);
        connection.Open();
        using var command = new SqlCommand(statement, connection);
        for (var i = 0; i < values.Length; i++) command.Parameters.AddWithValue("@p" + i, values[i]);
        command.ExecuteNonQuery();
    }

    private void AddCommunity(int addressID, int clientID, int communityID, string name, string street) =>
        Insert("INSERT INTO manageamerica.CommunityAddress (AddressID, ClientID, CommunityID, CommunityName, BUN, Street, City, [State], PostalCode) " +
               "VALUES (@p0, @p1, @p2, @p3, 'B1', @p4, 'Austin', 'TX', '78701')", addressID, clientID, communityID, name, street);

    // A client's communities by id with their address; an id the client has no row for (even one another client has)
    // is left out.
    [Fact]
    public async Task DccCommunityService_ReadsTheClientsCommunitiesWithTheirAddresses()
    {
        AddCommunity(_run + 1, _run, _run + 10, "Elm Court", "1 Elm St");
        AddCommunity(_run + 2, _run, _run + 20, "Oak Park", "2 Oak Ave");
        AddCommunity(_run + 3, _run + 1, _run + 30, "Other Client's", "3 Pine Rd");
        var service = new DccCommunityService(Configuration, null!);

        var elm = await service.GetCommunity(_run, _run + 10);
        var communities = await service.GetCommunities(_run, [_run + 10, _run + 20, _run + 30]);

        Assert.Equal(_run + 10, elm.CommunityId);
        Assert.Equal("Elm Court", elm.CommunityName);
        var address = Assert.Single(elm.Addresses);
        Assert.Equal((_run + 1, 1, "1 Elm St", "Austin", "TX", "78701"),
            (address.AddressID, address.AddressTypeID, address.Street, address.City, address.State, address.PostalCode));
        Assert.Equal(["Elm Court", "Oak Park"], communities.Select(c => c.CommunityName).Order());
    }

    // A client with no rentvine.Company row reads an empty base URL, and the client factory refuses it before any
    // request is made.
    [Fact]
    public async Task RentvineApiClientFactory_ForAClientWithoutACompanyRow_FailsOnTheMissingBaseUrl()
    {
        Insert("INSERT INTO rentvine.Company (ClientID, BaseUrl, Auth) VALUES (@p0, 'http://127.0.0.1:9/rentvine/', 'a2V5OnNlY3JldA==')", _run);
        using var services = new ServiceCollection().AddHttpClient().BuildServiceProvider();
        var factory = new RentvineApiClientFactory(services.GetRequiredService<IHttpClientFactory>(), new RentvineCompanyService(Configuration));

        var known = await factory.CreateForClient(_run.ToString());

        Assert.NotNull(known);
        await Assert.ThrowsAsync<UriFormatException>(() => factory.CreateForClient((_run + 1).ToString()));
    }
}
