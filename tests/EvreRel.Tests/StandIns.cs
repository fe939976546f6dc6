using System.Net.Http.Json;
using System.Text.Json.Nodes;
using Microsoft.Data.SqlClient;

namespace EvreRel.Tests;

/// <summary>
/// Addresses of the stand-ins from the test settings (ALVINEX_HOSTS_URL, ALVINEX_SQL, with their 127.0.0.1 defaults)
/// and the calls the tests use to put their own data into them.
/// </summary>
public static class StandIns
{
    public static readonly string HostsUrl = Setting("ALVINEX_HOSTS_URL", "http://127.0.0.1:5080").TrimEnd('/');
    public static readonly string Sql = Setting("ALVINEX_SQL",
        "Server=127.0.0.1,14330;Database=Alvinex;User ID=sa;Password=standin;Encrypt=False;TrustServerCertificate=True");
    public static string RestURL => HostsUrl + "/rentmanager";
    /// <summary>The token stubs/Hosts/appsettings.json lets in (RentManager:Tokens).</summary>
    public const string Token = "rm-test-token";

    private static readonly HttpClient Http = new();
    // Keys in the stand-ins outlive a run; each run starts from its own range.
    private static int _nextId = Random.Shared.Next(10_000, 90_000) * 1000;

    private static string Setting(string name, string fallback) =>
        Environment.GetEnvironmentVariable(name) is { Length: > 0 } value ? value : fallback;

    public static int NewId() => Interlocked.Increment(ref _nextId);

    /// <summary>Stores one object in the Rent Manager stand-in and returns it as saved (with its new id).</summary>
    public static JsonObject Post(string resource, JsonObject item)
    {
        using var request = new HttpRequestMessage(HttpMethod.Post, $"{RestURL}/{resource}") { Content = JsonContent.Create(item) };
        request.Headers.Add("X-RM12Api-ApiToken", Token);
        using var response = Http.Send(request);
        var text = response.Content.ReadAsStringAsync().Result;
        if (!response.IsSuccessStatusCode) throw new InvalidOperationException($"POST {resource}: {text}");
        var saved = JsonNode.Parse(text);
        return (saved as JsonArray)?[0]?.AsObject() ?? saved!.AsObject();
    }

    /// <summary>Runs one batch on the service's SQL Server database, values as @p0, @p1, ...</summary>
    public static void SqlExecute(string statement, params object[] values)
    {
        using var connection = new SqlConnection(Sql);
        connection.Open();
        using var command = new SqlCommand(statement, connection);
        for (var i = 0; i < values.Length; i++) command.Parameters.AddWithValue("@p" + i, values[i]);
        command.ExecuteNonQuery();
    }
}
