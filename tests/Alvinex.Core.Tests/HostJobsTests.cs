/*
 * Integration tests run Alvinex.Core's blob, Rentvine and ManageAmerica DCC services against live
 * local hosts, with the services joined through a real dependency-injection container. StandIns is
 * an xUnit class fixture: one instance is shared by every test in HostJobsTests, holding the
 * container, a blob container for the run and, once first read, the database rows the company
 * services look up. Each test seeds a host through its _seed route and calls a service obtained
 * from the fixture. It then checks the returned result, the records the host stored, or blob
 * content read back. Every id is Run plus a small offset, so tests within a run and separate runs
 * against the same hosts do not collide.
 */
using System.Net;
using System.Net.Http.Json;
using System.Text;
using System.Text.Json.Nodes;
using Alvinex.Core.BlobStorage;
using Alvinex.Core.BlobStorage.Exceptions;
using Alvinex.Core.Enums.Rentvine;
using Alvinex.Core.Models.ManageAmerica;
using Alvinex.Core.Models.Rentvine.PostParameters;
using Alvinex.Core.Models.Rentvine.QueryParameters;
using Alvinex.Core.ResilientApi;
using Alvinex.Core.Services.ManageAmerica;
using Alvinex.Core.Services.Rentvine;
using Azure.Storage.Blobs;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;

namespace Alvinex.Core.Tests;

/// <summary>
/// Alvinex.Core's host jobs (blob storage, Rentvine, ManageAmerica DCC, retries) through its own classes as DI joins
/// them, against the hosts scripts/start-standins.sh starts: Azurite, stubs/Hosts and the SQL Server stand-in. Their
/// addresses come from ALVINEX_BLOB, ALVINEX_HOSTS_URL and ALVINEX_SQL.
/// </summary>
public class StandIns : IDisposable
{
    /// <summary>
    /// Each address falls back to a local default when its environment variable is unset.
    /// </summary>
    public static readonly string BlobConnection = Environment.GetEnvironmentVariable("ALVINEX_BLOB") ?? "UseDevelopmentStorage=true";
    /// <summary>
    /// The trailing slash is trimmed because every use appends a path beginning with "/", which
    /// would otherwise give a double slash.
    /// </summary>
    public static readonly string HostsUrl = (Environment.GetEnvironmentVariable("ALVINEX_HOSTS_URL") ?? "http://127.0.0.1:5080").TrimEnd('/');
    public static readonly string SqlConnection = Environment.GetEnvironmentVariable("ALVINEX_SQL")
        ?? "Server=127.0.0.1,14330;Database=Alvinex;User ID=sa;Password=stand-in;Encrypt=False";

    // Ids of this run, so runs against long-lived stand-ins do not meet each other's records.
    public readonly int Run = Random.Shared.Next(10_000, 90_000) * 10;
    /// <summary>
    /// Set in the constructor from Run, e.g. Run 123450 gives hostjobs123450, which is all
    /// lowercase letters and digits as blob container names require.
    /// </summary>
    public readonly string Container;
    /// <summary>
    /// A fresh GUID that is this run's ManageAmerica id in the company row and also the UserKey
    /// header sent when seeding or reading the ManageAmerica host.
    /// </summary>
    public readonly string UserKey = Guid.NewGuid().ToString();
    /// <summary>
    /// Plain HttpClient, outside the resilient named clients, used for seeding, reading stored
    /// records and arming faults; the constructor gives it the Rentvine Basic credential.
    /// </summary>
    public readonly HttpClient Seeder = new();
    public readonly ServiceProvider Services;

    /// <summary>
    /// Builds the container with the valid DCC secret and makes sure the run's blob container
    /// exists before any test. The SQL batch is only wrapped in a Lazy here, not run.
    /// </summary>
    public StandIns()
    {
        Container = $"hostjobs{Run}";
        Services = Build(ConfigurationFor("dcc-secret"));
        new BlobServiceClient(BlobConnection).GetBlobContainerClient(Container).CreateIfNotExists();
        Seeder.DefaultRequestHeaders.Authorization = new("Basic", RentvineAuth);
        // One batch inserts the Rentvine company with this run's base URL and Auth, the
        // ManageAmerica company keyed by UserKey, and a user, all under ClientID Run.
        // SCOPE_IDENTITY then yields the identity from the last insert, the User row, and its
        // string form becomes UserId.
        _userId = new(() => Sql(@"Insert Into rentvine.Company (ClientID, BaseUrl, Auth) Values (@ClientID, @BaseUrl, @Auth);
Insert Into manageamerica.Company (ClientID, ManageAmericaID) Values (@ClientID, @UserKey);
Insert Into [User] (ClientID, UserName) Values (@ClientID, 'hostjobs');
Select Cast(SCOPE_IDENTITY() As int)",
            ("@ClientID", Run), ("@BaseUrl", HostsUrl + "/rentvine/"), ("@Auth", RentvineAuth), ("@UserKey", UserKey))!.ToString()!);
    }

    /// <summary>
    /// Lazy&lt;string&gt; is thread-safe by default, so tests reaching UserId at the same time
    /// still run the inserts once.
    /// </summary>
    private readonly Lazy<string> _userId;

    /// <summary>
    /// A user of this run's client, whose Rentvine and ManageAmerica company rows the company services read (written
    /// on first use, so the blob tests do not need the database).
    /// </summary>
    public string UserId => _userId.Value;

    /// <summary>
    /// Base64 of the RENTVINE_CREDENTIALS value in Basic form. The same string is written to the
    /// company row and sent by Seeder, so the services and the seeding calls authenticate alike.
    /// </summary>
    public static string RentvineAuth => Convert.ToBase64String(Encoding.UTF8.GetBytes(
        (Environment.GetEnvironmentVariable("RENTVINE_CREDENTIALS") ?? "rentvine-key:rentvine-secret")));

    /// <summary>
    /// Only the ManageAmerica client secret varies, so a test can build a second container whose
    /// token requests fail while the connection string and client id stay the same.
    /// </summary>
    public static IConfiguration ConfigurationFor(string dccSecret) => new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string?>
    {
        ["ConnectionStrings:DefaultConnection"] = SqlConnection,
        ["ManageAmerica:ClientId"] = "dcc-client",
        ["ManageAmerica:ClientSecret"] = dccSecret,
    }).Build();

    /// <summary>
    /// The registrations a host application makes for Alvinex.Core's blob, Rentvine and ManageAmerica services.
    /// </summary>
    public static ServiceProvider Build(IConfiguration configuration)
    {
        var services = new ServiceCollection();
        services.AddLogging();
        services.AddSingleton(configuration);
        // The Rentvine client gets no base address here; the company row written by the fixture
        // carries BaseUrl instead, while the two ManageAmerica clients point at fixed paths on the
        // hosts server.
        services.AddResilientHttpClient("RentvineApi");
        services.AddResilientHttpClient("ManageAmericaApi", HostsUrl + "/manageamerica/");
        services.AddResilientHttpClient("ManageAmericaAuthApi", HostsUrl + "/manageamerica-auth/");
        services.AddSingleton(new BlobServiceClient(BlobConnection));
        services.AddSingleton<IBlobService, BlobService>();

        services.AddSingleton<RentvineCompanyService>();
        services.AddSingleton<IRentvineApiClientFactory, RentvineApiClientFactory>();
        services.AddSingleton<IRentvineServiceBuilder, RentvineServiceBuilder>();
        // The API services are transient, so every resolution yields a new instance.
        services.AddTransient<LeaseService>();
        services.AddTransient<OwnerService>();
        services.AddTransient<FileService>();
        services.AddTransient<MassLetterService>();
        services.AddTransient<ContactService>();
        services.AddTransient<CombinedLetterService>();
        services.AddTransient<CombinedNoteService>();

        services.AddSingleton<ManageAmericaCompanyService>();
        services.AddSingleton<DccApiTokenManager>();
        services.AddSingleton<IManageAmericaApiClientFactory, ManageAmericaApiClientFactory>();
        services.AddSingleton<IDccServiceBuilder, DccServiceBuilderFactory>();
        // Open generic registration: DccServiceBuilder<T> resolves for any closed T.
        services.AddTransient(typeof(DccServiceBuilder<>));
        services.AddTransient<DccBatchService>();
        services.AddTransient<DccDocumentService>();
        services.AddTransient<DccCommunityService>();
        services.AddTransient<DccTemplateService>();
        services.AddTransient<DccUserService>();
        services.AddTransient<DccManagerService>();
        return services.BuildServiceProvider();
    }

    public IBlobService Blobs => Services.GetRequiredService<IBlobService>();

    /// <summary>
    /// Resolves a Rentvine service for ClientID Run. The builder reads that client's company row,
    /// so the row must already exist when BuildClientId runs.
    /// </summary>
    public T Rentvine<T>() where T : RentvineServiceBase
    {
        _ = UserId; // this run's company rows
        return Services.GetRequiredService<IRentvineServiceBuilder>().BuildClientId<T>(Run.ToString());
    }

    /// <summary>
    /// Reading UserId first runs the inserts, so the user and its ManageAmerica company row exist
    /// before the builder looks them up.
    /// </summary>
    public T Dcc<T>() where T : DccServiceBase => Services.GetRequiredService<IDccServiceBuilder>().Build<T>(UserId);

    /// <summary>
    /// Runs one command on a fresh connection and returns the first column of the first row, or
    /// null when there is no row. AddWithValue infers each parameter's SQL type from its value.
    /// </summary>
    public object? Sql(string sql, params (string Name, object Value)[] parameters)
    {
        using var connection = new SqlConnection(SqlConnection);
        using var command = new SqlCommand(sql, connection);
        foreach (var (name, value) in parameters)
        {
            command.Parameters.AddWithValue(name, value);
        }
        connection.Open();
        return command.ExecuteScalar();
    }

    /// <summary>
    /// Fills a stand-in's store through its seed route ("rentvine" or "manageamerica" host).
    /// </summary>
    public async Task Seed(string host, string collection, JsonNode records)
    {
        // The records may be a JSON object or an array; tests pass both, and
        // EnsureSuccessStatusCode makes a rejected seed fail the test at once.
        using var request = new HttpRequestMessage(HttpMethod.Post, $"{HostsUrl}/{host}/_seed/{collection}") { Content = JsonContent.Create(records) };
        // ManageAmerica routes need a bearer token from the same token manager the services use,
        // plus the UserKey header naming this run's user.
        if (host == "manageamerica")
        {
            request.Headers.Authorization = new("Bearer", await Services.GetRequiredService<DccApiTokenManager>().GetToken(UserKey));
            request.Headers.Add("UserKey", UserKey);
        }
        (await Seeder.SendAsync(request)).EnsureSuccessStatusCode();
    }

    public async Task<JsonArray> Stored(string host, string collection)
    {
        // Reads a collection back over the same route with GET, so tests can inspect what a
        // service posted; the body must be a JSON array for the cast to hold.
        using var request = new HttpRequestMessage(HttpMethod.Get, $"{HostsUrl}/{host}/_seed/{collection}");
        if (host == "manageamerica")
        {
            request.Headers.Authorization = new("Bearer", await Services.GetRequiredService<DccApiTokenManager>().GetToken(UserKey));
            request.Headers.Add("UserKey", UserKey);
        }
        return (JsonArray)JsonNode.Parse(await (await Seeder.SendAsync(request)).Content.ReadAsStringAsync())!;
    }

    public async Task<string> ReadBlob(string blob)
    {
        // If Exists is false, Assert.True stops the test with the blob name as its message before
        // the content stream is read.
        using var response = await Blobs.DownloadAsync(new DownloadBlobRequest(Container, blob));
        Assert.True(response.Exists, blob + " is not in blob storage");
        return await new StreamReader(response.Content).ReadToEndAsync();
    }

    /// <summary>
    /// Disposes the container with the singletons it created, then the seeding client.
    /// </summary>
    public void Dispose()
    {
        Services.Dispose();
        Seeder.Dispose();
    }
}

/// <summary>
/// xUnit gives every test here the same StandIns, so Run, Container and UserId are shared and tests
/// stay apart only through their different offsets from Run.
/// </summary>
public class HostJobsTests : IClassFixture<StandIns>
{
    private readonly StandIns _hosts;
    private readonly int _run;

    public HostJobsTests(StandIns hosts)
    {
        _hosts = hosts;
        _run = hosts.Run;
    }

    // Job 1: blob storage on Azurite.

    [Fact]
    public async Task BlobService_SavesListsDownloadsCopiesMovesAndDeletes()
    {
        var blobs = _hosts.Blobs;
        var container = _hosts.Container;
        // The accented text checks that saving text and reading it back with StreamReader keep
        // non-ASCII characters intact.
        await blobs.SaveAsync(new SaveTextBlobRequest("first letter to José Núñez", container, "in/a.txt", "text/plain"), default);

        await blobs.CopyAsync(new CopyBlobRequest(container, "in/a.txt", "copy/a.txt"), default);
        // Copy then move: the move must remove copy/a.txt, while the original in/a.txt stays
        // listed.
        await blobs.MoveAsync(new MoveBlobRequest(container, "copy/a.txt", "moved/a.txt"), default);

        var names = await blobs.GetListAsync(container, default).ToListAsync();
        Assert.Contains("in/a.txt", names);
        Assert.Contains("moved/a.txt", names);
        Assert.DoesNotContain("copy/a.txt", names);
        Assert.Equal("first letter to José Núñez", await _hosts.ReadBlob("moved/a.txt"));

        // DeleteAsync reports true for a blob it removed. Afterwards both ExistsAsync and a
        // download report the blob as absent instead of throwing.
        Assert.True(await blobs.DeleteAsync(new DeleteBlobRequest(container, "in/a.txt"), default));
        Assert.False(await blobs.ExistsAsync(new GetBlobRequest(container, "in/a.txt"), default));
        Assert.False((await blobs.DownloadAsync(new DownloadBlobRequest(container, "in/a.txt"))).Exists);
    }

    [Fact]
    public async Task BlobService_CopyingAllBlobsInAFolder_SwapsOnlyTheLeadingFolderAndCountsEachCopy()
    {
        var blobs = _hosts.Blobs;
        // Each blob's content is its own name; one sits directly in letters and one in a
        // subfolder.
        foreach (var name in new[] { "letters/newsletters.txt", "letters/2026/letters.txt" })
        {
            await blobs.SaveAsync(new SaveTextBlobRequest(name, _hosts.Container, name), default);
        }

        // Only the leading folder is swapped: letters/newsletters.txt becomes
        // archive/newsletters.txt, with the "letters" inside "newsletters" untouched.
        // letters/2026/letters.txt becomes archive/2026/letters.txt, keeping its inner file name;
        // the return value counts the two copies.
        var copied = await blobs.CopyAsync(new CopyAllBlobsInPathRequest(_hosts.Container, "letters", _hosts.Container, "archive"), default);

        Assert.Equal(2, copied);
        // Sorted so the check does not depend on the listing order.
        var archived = (await blobs.GetListAsync(_hosts.Container, default).ToListAsync()).Where(name => name.StartsWith("archive"));
        Assert.Equal(["archive/2026/letters.txt", "archive/newsletters.txt"], archived.Order());
    }

    [Fact]
    public async Task BlobService_SavingOverAnExistingBlob_ThrowsUnlessOverwriteIsAsked()
    {
        var blobs = _hosts.Blobs;
        // The first save creates twice.txt with OverwriteIfExisting left at its default, which the
        // next call shows refuses a second save.
        await blobs.SaveAsync(new SaveBlobStreamRequest(new MemoryStream("one"u8.ToArray()), _hosts.Container, "twice.txt"), default);

        var error = await Assert.ThrowsAsync<BlobAlreadyExistsException>(() =>
            blobs.SaveAsync(new SaveBlobStreamRequest(new MemoryStream("two"u8.ToArray()), _hosts.Container, "twice.txt"), default));
        Assert.Equal("twice.txt", error.BlobName);
        // The refused save leaves the first content in place.
        Assert.Equal("one", await _hosts.ReadBlob("twice.txt"));

        await blobs.SaveAsync(new SaveBlobStreamRequest(new MemoryStream("two"u8.ToArray()), _hosts.Container, "twice.txt") { OverwriteIfExisting = true }, default);
        Assert.Equal("two", await _hosts.ReadBlob("twice.txt"));
    }

    // Job 2: Rentvine, with the company's base URL and credential read from the service's database.

    [Fact]
    public async Task Rentvine_ReadsLeaseTenantsAndActiveOwners()
    {
        // Offsets from Run keep this test's ids apart from those of the others in the shared
        // store.
        var lease = _run + 1;
        // A lease record holds both the lease and its unit, which GetLease returns as Lease and
        // Unit.
        await _hosts.Seed("rentvine", "leases", new JsonObject
        {
            ["lease"] = new JsonObject { ["leaseID"] = $"{lease}", ["unitID"] = "77" },
            ["unit"] = new JsonObject { ["unitID"] = "77", ["name"] = "Unit 4B" },
        });
        // The third tenant belongs to lease+100, so the result for this lease must leave it out
        // and keep the first two in seeded order.
        await _hosts.Seed("rentvine", "leaseTenants", new JsonArray(
            Tenant(_run + 2, lease, "Ada Lane"), Tenant(_run + 3, lease, "Bo Lane"), Tenant(_run + 4, lease + 100, "Elsewhere")));
        // isActive is sent as the strings "1" and "0"; the ActiveFilter.Yes query must return only
        // the first owner.
        await _hosts.Seed("rentvine", "owners", new JsonArray(
            Owner(_run + 5, "Active Owner", "1"), Owner(_run + 6, "Former Owner", "0")));

        var leases = _hosts.Rentvine<LeaseService>();
        var read = await leases.GetLease(lease);
        var tenants = await leases.GetLeaseTenants(lease);

        Assert.Equal($"{lease}", read!.Lease.LeaseId);
        Assert.Equal("Unit 4B", read.Unit.Name);
        Assert.Equal(new[] { "Ada Lane", "Bo Lane" }, tenants!.Select(t => t.Contact.Name));

        var owners = _hosts.Rentvine<OwnerService>();
        var active = await owners.GetOwners(new OwnerQueryParameters { IsActive = ActiveFilter.Yes });
        Assert.Contains(active!, o => o.Contact!.Name == "Active Owner");
        Assert.DoesNotContain(active!, o => o.Contact!.Name == "Former Owner");
        // GetOwner returns the response as text, so a substring check finds the inactive owner by
        // its id.
        Assert.Contains("Former Owner", await owners.GetOwner(_run + 6));

        static JsonNode Tenant(int id, int leaseId, string name) => new JsonObject
        {
            ["leaseTenant"] = new JsonObject { ["leaseTenantID"] = $"{id}", ["leaseID"] = $"{leaseId}", ["contactID"] = $"{id}" },
            ["contact"] = new JsonObject { ["contactID"] = $"{id}", ["name"] = name },
        };
        static JsonNode Owner(int id, string name, string isActive) => new JsonObject
        {
            ["contact"] = new JsonObject { ["contactID"] = $"{id}", ["name"] = name, ["isActive"] = isActive },
        };
    }

    [Fact]
    public async Task Rentvine_GetLetter_SavesTheLetterFileIntoBlobStorage()
    {
        // The file is uploaded first so that the letter record can carry the FileID the host
        // assigned.
        var uploaded = await _hosts.Rentvine<FileService>().UploadFile(new MemoryStream("%PDF letter"u8.ToArray()), $"letter-{_run}.pdf");
        await _hosts.Seed("rentvine", "letters", new JsonObject
        {
            ["letter"] = new JsonObject { ["letterID"] = $"{_run + 10}", ["templateObjectTypeID"] = "4", ["objectID"] = "1", ["fileID"] = uploaded!.File!.FileID },
        });

        // Only the letter record is seeded. The blob path rentvine/letter-{Run}.pdf therefore
        // shows that GetLetter followed the letter's fileID to the uploaded file and kept its file
        // name under the folder argument.
        var result = await _hosts.Rentvine<CombinedLetterService>().GetLetter(_hosts.Blobs, _hosts.Container, "rentvine", "acme", _run + 10);

        Assert.True(result.IsSuccess, result.Message);
        Assert.Equal($"rentvine/letter-{_run}.pdf", result.Value!.Value!.Blob);
        Assert.Equal("application/pdf", result.Value.Value.ContentType);
        Assert.Equal("%PDF letter", await _hosts.ReadBlob($"rentvine/letter-{_run}.pdf"));
    }

    [Fact]
    public async Task Rentvine_MassLetter_ListsRecipientsTheirAddressesAndSavesTheLetterIntoBlobStorage()
    {
        // The second bulk letter uses bulk+1 and the recipient's letter bulk+2.
        int bulk = _run + 60, contact = _run + 61;
        var uploaded = await _hosts.Rentvine<FileService>().UploadFile(new MemoryStream("%PDF bulk"u8.ToArray()), $"bulk-{_run}.pdf");
        // The first bulk letter is processed and has a file; the second is unprocessed and has
        // none, which GetMassLetter must report as a failure.
        await _hosts.Seed("rentvine", "bulkLetters", new JsonArray(
            new JsonObject { ["bulkLetter"] = new JsonObject { ["bulkLetterID"] = $"{bulk}", ["letterTemplateID"] = $"{_run}", ["isProcessed"] = "1", ["fileID"] = uploaded!.File!.FileID } },
            new JsonObject { ["bulkLetter"] = new JsonObject { ["bulkLetterID"] = $"{bulk + 1}", ["letterTemplateID"] = $"{_run + 1}", ["isProcessed"] = "0" } }));
        await _hosts.Seed("rentvine", $"bulkLetterRecipients/{bulk}", new JsonArray(new JsonObject
        {
            ["letter"] = new JsonObject { ["letterID"] = $"{bulk + 2}", ["bulkLetterID"] = $"{bulk}" },
            ["contact"] = new JsonObject { ["contactID"] = $"{contact}", ["name"] = "Cy Reed" },
        }));
        await _hosts.Seed("rentvine", $"contactAddresses/{contact}", new JsonArray(new JsonObject
        {
            ["contactAddressID"] = "1", ["contactID"] = $"{contact}", ["isPrimary"] = "1", ["address"] = "9 Pine Rd", ["city"] = "Reno", ["stateID"] = "NV", ["postalCode"] = "89501",
        }));
        var massLetters = _hosts.Rentvine<MassLetterService>();

        // Filtering by template id Run matches only the first bulk letter.
        var listed = await massLetters.GetMassLetters(new MassLetterQueryParameters { LetterTemplateIDs = new() { $"{_run}" } });
        var recipient = Assert.Single((await massLetters.GetMassLetterRecipients(bulk))!);
        var address = Assert.Single((await _hosts.Rentvine<ContactService>().GetContactAddresses(int.Parse(recipient.Contact.ContactID))));
        var saved = await _hosts.Rentvine<CombinedLetterService>().GetMassLetter(_hosts.Blobs, _hosts.Container, "bulk", "acme", bulk);
        // The unprocessed letter comes back as a failed result instead of an exception.
        var unprocessed = await _hosts.Rentvine<CombinedLetterService>().GetMassLetter(_hosts.Blobs, _hosts.Container, "bulk", "acme", bulk + 1);

        Assert.Equal($"{bulk}", Assert.Single(listed!).BulkLetter.BulkLetterID);
        Assert.Equal("Cy Reed", recipient.Contact.Name);
        Assert.Equal("Reno", address.City);
        Assert.True(saved.IsSuccess, saved.Message);
        Assert.Equal("%PDF bulk", await _hosts.ReadBlob($"bulk/bulk-{_run}.pdf"));
        Assert.False(unprocessed.IsSuccess);
    }

    [Fact]
    public async Task Rentvine_AddNoteWithFile_UploadsTheBlobAndAttachesItToTheNote()
    {
        // The definition gives the container, blob path and content type the note service reads
        // the attachment from.
        var file = new AzureFileDefinition(_hosts.Container, $"notes/receipt-{_run}.pdf", contentType: "application/pdf");
        await _hosts.Blobs.SaveAsync(new SaveBlobStreamRequest(new MemoryStream("%PDF receipt"u8.ToArray()), file), default);

        // AddNoteWithFile takes the saved blob and posts it together with the note to the host.
        var result = await _hosts.Rentvine<CombinedNoteService>().AddNoteWithFile(_hosts.Blobs, file,
            new NotePostParameters { Note = $"Mailed {_run}", ObjectID = "42", ObjectTypeID = NoteObjectTypeID.Lease }, default);

        Assert.True(result.IsSuccess, result.Message);
        // The stored note shows objectTypeID 4 for NoteObjectTypeID.Lease and an attachment named
        // by the blob's last path segment; its size 12 is the byte length of "%PDF receipt".
        var note = (await _hosts.Stored("rentvine", "notes")).Single(n => n!["note"]!["note"]!.ToString() == $"Mailed {_run}")!;
        Assert.Equal("4", note["note"]!["objectTypeID"]!.ToString());
        var attached = note["fileAttachments"]!.AsArray().Single()!["file"]!;
        Assert.Equal($"receipt-{_run}.pdf", attached["fileName"]!.ToString());
        Assert.Equal("12", attached["fileSize"]!.ToString());
    }

    [Fact]
    public async Task Rentvine_UnknownIdsAndBadCredentials_Fail()
    {
        // An unseeded lease id: the 404 reaches the caller as an HttpRequestException carrying
        // StatusCode, not as a null result.
        var notFound = await Assert.ThrowsAsync<HttpRequestException>(() => _hosts.Rentvine<LeaseService>().GetLease(_run + 99));
        Assert.Equal(HttpStatusCode.NotFound, notFound.StatusCode);

        // CombinedLetterService instead turns the same failure into an unsuccessful result whose
        // message contains the status code.
        var letter = await _hosts.Rentvine<CombinedLetterService>().GetLetter(_hosts.Blobs, _hosts.Container, "rentvine", "acme", _run + 99);
        Assert.False(letter.IsSuccess);
        Assert.Contains("404", letter.Message);

        // A second company under ClientID Run+1 with a different Auth value, which the host
        // answers with 401.
        _hosts.Sql("Insert Into rentvine.Company (ClientID, BaseUrl, Auth) Values (@ClientID, @BaseUrl, 'd3Jvbmc6Y3JlZGVudGlhbHM=')",
            ("@ClientID", _run + 1), ("@BaseUrl", StandIns.HostsUrl + "/rentvine/"));
        // Built directly from the builder because Rentvine<T> always uses the fixture's own client
        // id.
        var builder = _hosts.Services.GetRequiredService<IRentvineServiceBuilder>();
        var denied = await Assert.ThrowsAsync<HttpRequestException>(() => builder.BuildClientId<LeaseService>($"{_run + 1}").GetLease(_run + 1));
        Assert.Equal(HttpStatusCode.Unauthorized, denied.StatusCode);
    }

    // Job 4: the named clients retry a 5xx.

    [Fact]
    public async Task ResilientClient_RetriesA503FromTheHost()
    {
        var lease = _run + 20;
        // Only a lease id is seeded, since only LeaseId is read back.
        await _hosts.Seed("rentvine", "leases", new JsonObject { ["lease"] = new JsonObject { ["leaseID"] = $"{lease}" } });
        (await _hosts.Seeder.PostAsync($"{StandIns.HostsUrl}/rentvine/_faults",
            JsonContent.Create(new { path = $"api/manager/leases/{lease}", status = 503, count = 1 }))).EnsureSuccessStatusCode();

        // The _faults call above makes the host answer the next request to this lease's path with
        // 503. The read therefore succeeds only if the named client retries.
        var read = await _hosts.Rentvine<LeaseService>().GetLease(lease);

        Assert.Equal($"{lease}", read!.Lease.LeaseId);
    }

    // Job 3: ManageAmerica DCC, with the user's ManageAmerica id read from the service's database and a token from
    // the token service.

    [Fact]
    public async Task Dcc_GetBatch_FetchesEveryPageOfDocuments()
    {
        // Documents get ids batch+1 to batch+count, and the offsets 30, 40 and 50 keep each DCC
        // test's batches and documents apart.
        var batch = _run + 30;
        await SeedBatch(batch, 5, communityId: _run);
        // OverridePaging(2) sets the page size to two, so five documents span three pages.
        // GetBatch without a page number must gather all five, while page 2 holds batch+3 and
        // batch+4.
        var builder = _hosts.Services.GetRequiredService<IDccServiceBuilder>().CreateBuilder<DccBatchService>().OverridePaging(2);

        var all = await builder.Build(_hosts.UserId).GetBatch(batch);
        var secondPage = await builder.Build(_hosts.UserId).GetBatch(batch, pageNumber: 2);
        // The start date is earlier than the batch's created date, and community Run matches only
        // the batch seeded here.
        var batches = await _hosts.Dcc<DccBatchService>().GetBatches(new DateTime(2026, 3, 1), _run, null, -1);

        Assert.Equal(5, all.DocumentCount);
        Assert.Equal(Enumerable.Range(batch + 1, 5), all.Documents.Select(d => d.DocumentId));
        Assert.Equal(new[] { batch + 3, batch + 4 }, secondPage.Documents.Select(d => d.DocumentId));
        Assert.Equal(batch, Assert.Single(batches).BatchId);
    }

    [Fact]
    public async Task Dcc_GetAllDocumentsInBatch_SavesEachZipEntryAsABlob()
    {
        var batch = _run + 40;
        await SeedBatch(batch, 3);

        // Each document of the batch must become a blob dcc/doc-{id}.pdf holding its decoded
        // content, returned in document order.
        var result = await _hosts.Dcc<DccDocumentService>().GetAllDocumentsInBatch(_hosts.Blobs, _hosts.Container, "dcc", batch);
        // One document, batch+3, is saved under its own folder so the check reads a blob the batch
        // save did not write.
        var one = await _hosts.Dcc<DccDocumentService>().GetDocument(_hosts.Blobs, _hosts.Container, "dcc-one", "acme", batch, batch + 3);

        Assert.True(result.IsSuccess, result.Message);
        Assert.True(one.IsSuccess, one.Message);
        Assert.Equal($"%PDF {batch + 3}", await _hosts.ReadBlob($"dcc-one/doc-{batch + 3}.pdf"));
        Assert.Equal(new[] { $"dcc/doc-{batch + 1}.pdf", $"dcc/doc-{batch + 2}.pdf", $"dcc/doc-{batch + 3}.pdf" },
            result.Value!.Select(r => r.Value!.Blob));
        Assert.Equal($"%PDF {batch + 2}", await _hosts.ReadBlob($"dcc/doc-{batch + 2}.pdf"));
    }

    [Fact]
    public async Task Dcc_AddNote_PostsTheNoteAndReportsAnUnknownDocument()
    {
        var batch = _run + 50;
        // A single document, batch+1; batch+9 is never seeded.
        await SeedBatch(batch, 1);
        var documents = _hosts.Dcc<DccDocumentService>();

        var receipt = new AzureFileDefinition(_hosts.Container, $"dcc-notes/receipt-{_run}.pdf", contentType: "application/pdf");
        await _hosts.Blobs.SaveAsync(new SaveBlobStreamRequest(new MemoryStream("%PDF receipt"u8.ToArray()), receipt), default);

        var added = await documents.AddNote(batch + 1, $"Mailed certified {_run}");
        // The overload taking blob storage and a file definition attaches the saved receipt, which
        // the host stores with its file name.
        var withFile = await documents.AddNote(_hosts.Blobs, receipt, batch + 1, $"Receipt {_run}");
        // An unknown document gives a failed result whose message names the id, not an exception.
        var unknown = await documents.AddNote(batch + 9, "lost");

        Assert.True(added.IsSuccess, added.Message);
        Assert.True(withFile.IsSuccess, withFile.Message);
        var notes = await _hosts.Stored("manageamerica", "notes");
        Assert.Contains(notes, n => (int)n!["documentId"]! == batch + 1 && n["notes"]!.ToString() == $"Mailed certified {_run}");
        Assert.Contains(notes, n => n!["notes"]!.ToString() == $"Receipt {_run}" && n["fileName"]!.ToString() == $"receipt-{_run}.pdf");
        Assert.False(unknown.IsSuccess);
        Assert.Contains($"Document {batch + 9} not found", unknown.Message);
    }

    [Fact]
    public async Task Dcc_GetCommunities_FromTheApiForAUserAndFromTheDatabaseForAClient()
    {
        // A fresh GUID as member, so only Elm Court lists this user.
        var member = Guid.NewGuid();
        await _hosts.Seed("manageamerica", "communities", new JsonArray(
            new JsonObject { ["communityId"] = _run + 1, ["communityName"] = "Elm Court", ["members"] = new JsonArray(member.ToString()) },
            new JsonObject { ["communityId"] = _run + 2, ["communityName"] = "Oak Row", ["members"] = new JsonArray() }));
        // Only Elm Court gets an address row for ClientID Run, so asking for both ids returns one
        // community with one address.
        _hosts.Sql(@"Insert Into manageamerica.CommunityAddress (AddressID, ClientID, CommunityID, CommunityName, BUN, Street, City, [State], PostalCode)
Values (@AddressID, @ClientID, @CommunityID, 'Elm Court', 'B1', '1 Elm St', 'Austin', 'TX', '78701')",
            ("@AddressID", _run + 1), ("@ClientID", _run), ("@CommunityID", _run + 1));
        var communities = _hosts.Dcc<DccCommunityService>();

        var ofUser = await communities.GetCommunities(member.ToString());
        // This overload takes a client id and community ids and, unlike the user overload, answers
        // from the CommunityAddress table.
        var fromDatabase = await communities.GetCommunities(_run, new[] { _run + 1, _run + 2 });

        Assert.Equal("Elm Court", Assert.Single(ofUser).CommunityName);
        var stored = Assert.Single(fromDatabase);
        Assert.Equal(_run + 1, stored.CommunityId);
        Assert.Equal("1 Elm St", Assert.Single(stored.Addresses).Street);
    }

    [Fact]
    public async Task Dcc_ListsTemplatesSinceADateOfAUser_UsersOfACommunity_AndManagers()
    {
        // Fresh GUID user keys keep this run's author, users and manager distinguishable in the
        // shared host store.
        var author = Guid.NewGuid().ToString();
        var (member, other, manager) = (Guid.NewGuid().ToString(), Guid.NewGuid().ToString(), Guid.NewGuid().ToString());
        // Two templates by the same author, one created after the query date and one before; only
        // the newer must come back.
        await _hosts.Seed("manageamerica", "templates", new JsonArray(
            new JsonObject { ["templateId"] = _run + 1, ["templateName"] = "Notice", ["createdBy"] = author, ["createdDate"] = "2026-03-05T09:00:00" },
            new JsonObject { ["templateId"] = _run + 2, ["templateName"] = "Old notice", ["createdBy"] = author, ["createdDate"] = "2025-01-05T09:00:00" }));
        await _hosts.Seed("manageamerica", "users", new JsonArray(
            new JsonObject { ["userKey"] = member, ["lastName"] = "Member", ["communities"] = new JsonArray(_run + 7) },
            new JsonObject { ["userKey"] = other, ["lastName"] = "Other", ["communities"] = new JsonArray(_run + 8) }));
        // Managers are seeded as one object; the list may also hold managers from other runs,
        // hence the Contains check.
        await _hosts.Seed("manageamerica", "managers", new JsonObject { ["userKey"] = manager, ["lastName"] = "Manager" });

        var templates = await _hosts.Dcc<DccTemplateService>().GetTemplates(new DateTime(2026, 3, 1), author);
        var users = await _hosts.Dcc<DccUserService>().GetUsers(_run + 7);
        var managers = await _hosts.Dcc<DccManagerService>().GetUsers();

        Assert.Equal("Notice", Assert.Single(templates).TemplateName);
        Assert.Equal(member, Assert.Single(users).UserKey);
        Assert.Contains(managers, m => m.UserKey == manager);
    }

    [Fact]
    public async Task Dcc_WithoutAValidToken_Fails()
    {
        // A separate container whose token requests carry a wrong secret; it is disposed at the
        // end of the test and leaves the fixture's container untouched.
        using var badSecret = StandIns.Build(StandIns.ConfigurationFor("not-the-secret"));

        var service = badSecret.GetRequiredService<IDccServiceBuilder>().Build<DccBatchService>(_hosts.UserId);
        // The failed authorization reaches the caller as an HttpRequestException with status 401.
        var error = await Assert.ThrowsAsync<HttpRequestException>(() => service.GetBatches(null, null, null, null));

        Assert.Equal(HttpStatusCode.Unauthorized, error.StatusCode);
    }

    /// <summary>
    /// Seeds the batch and its documents in parallel. Documents are numbered from batch+1, e.g.
    /// batch 100040 with three documents gives ids 100041 to 100043. communityId defaults to 0, so
    /// only the paging test ties a batch to community Run.
    /// </summary>
    private Task SeedBatch(int batch, int documents, int communityId = 0) => Task.WhenAll(
        _hosts.Seed("manageamerica", "batches", new JsonObject
        {
            ["batchId"] = batch, ["batchName"] = $"Batch {batch}", ["templateId"] = 3, ["userKey"] = _hosts.UserKey,
            ["createdDate"] = "2026-03-05T10:00:00", ["communityId"] = communityId,
        }),
        _hosts.Seed("manageamerica", "documents", new JsonArray(Enumerable.Range(batch + 1, documents).Select(id => (JsonNode)new JsonObject
        {
            // Each document is named doc-{id}.pdf with content sent as Base64, which the services
            // decode back into the "%PDF {id}" text that ReadBlob compares.
            ["documentId"] = id, ["batchId"] = batch, ["residentName"] = $"Resident {id}", ["fileName"] = $"doc-{id}.pdf",
            ["content"] = Convert.ToBase64String(Encoding.UTF8.GetBytes($"%PDF {id}")),
        }).ToArray())));
}
