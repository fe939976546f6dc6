/*
 * Tests the named resilient client against LocalHttpServer. A 503 is retried but a 404 is not, and
 * route segments and query parameters end up in the URL. Auto-paging takes the page count from the
 * record total, and a multipart body keeps its own Content-Type when the headers name JSON. Each
 * test builds its own service provider through Register.
 */
using Alvinex.Core.ResilientApi;
using Microsoft.Extensions.DependencyInjection;
using System.Text.Json;

namespace Alvinex.Core.Tests;

public class ResilientApiTests
{
    /// <summary>
    /// Registers the named client with the server's base address and returns the factory, which
    /// each test passes to ResilientApiClient together with the same name.
    /// </summary>
    private static IHttpClientFactory Register(string name, Uri baseUri)
    {
        var services = new ServiceCollection();
        services.AddLogging();
        services.AddResilientHttpClient(name, baseUri.ToString());
        return services.BuildServiceProvider().GetRequiredService<IHttpClientFactory>();
    }

    [Fact]
    public async Task Registered_client_retries_a_503_then_returns_the_answer()
    {
        // The handler answers 503 to the first request (index 0) and the JSON body to every later
        // one, so two recorded requests prove exactly one retry.
        using var server = new LocalHttpServer((i, _) => i == 0 ? (503, "") : (200, "{\"id\":42}"));
        var client = new ResilientApiClient("TestApi", Register("TestApi", server.BaseUri));

        var request = client.PrepareRequest(HttpMethod.Get, "api/manager/leases/");
        // The null-valued parameter is dropped, as the request-line assertion below shows.
        request.AddRouteSegment(42).AddParameter("includes", "unit").AddParameter("skipped", null);
        request.WithHeaders(new QueryHeaders { { "Authorization", "Basic abc" } });
        var result = await request.SendAsync<JsonElement>();

        Assert.Equal(42, result.GetProperty("id").GetInt32());
        Assert.Equal(2, server.Requests.Count);
        // The first try and the retry both carry the same path and query.
        Assert.All(server.Requests, r => Assert.StartsWith("GET /api/manager/leases/42?includes=unit HTTP/1.1", r));
        // Checking the second request shows that the retry keeps the headers set through
        // WithHeaders.
        Assert.Contains("Authorization: Basic abc", server.Requests[1]);
    }

    [Fact]
    public async Task A_client_error_is_not_retried_and_throws_with_the_body()
    {
        using var server = new LocalHttpServer((_, _) => (404, "{\"error\":\"no lease\"}"));
        var client = new ResilientApiClient("TestApi", Register("TestApi", server.BaseUri));

        var error = await Assert.ThrowsAsync<HttpRequestException>(() => client.PrepareRequest(HttpMethod.Get, "/api/manager/leases/9").SendAsync<JsonElement>());

        Assert.Equal(System.Net.HttpStatusCode.NotFound, error.StatusCode);
        // The message carries the response body, and Single on Requests shows the 404 was sent
        // only once.
        Assert.Contains("no lease", error.Message);
        Assert.Single(server.Requests);
    }

    [Fact]
    public async Task Auto_paging_reads_the_record_total_and_fetches_each_page()
    {
        // Every page reports documentCount 5 and puts its own request index in documents, so the
        // order of the pages can be checked.
        using var server = new LocalHttpServer((i, _) => (200, $"{{\"documentCount\":5,\"documents\":[{i}]}}"));
        var client = new ResilientApiClient("TestApi", Register("TestApi", server.BaseUri));

        var request = client.PrepareRequest(HttpMethod.Get, "/api/v1/Batch/3");
        // A total of 5 with page size 2 gives ceil(5/2) = 3 pages, numbered from 1.
        request.WithAutoPaging(json => json.GetProperty("documentCount").GetInt32(), 2);
        var pages = await request.SendPagedAsync<JsonElement>();

        Assert.Equal(3, pages.Count);
        Assert.Equal(["pageNumber=1&pageSize=2", "pageNumber=2&pageSize=2", "pageNumber=3&pageSize=2"],
            server.Requests.Select(r => r.Split(' ')[1].Split('?')[1]));
        // pages[2] holds index 2, so the pages come back in the order they were requested.
        Assert.Equal(2, pages[2].GetProperty("documents")[0].GetInt32());
    }

    [Fact]
    public async Task A_form_body_keeps_its_multipart_type_under_json_auth_headers()
    {
        using var server = new LocalHttpServer((_, _) => (200, ""));
        var client = new ResilientApiClient("TestApi", Register("TestApi", server.BaseUri));

        var request = client.PrepareRequest(HttpMethod.Post, "/api/v1/Document/notes");
        request.AddRouteSegment(7).WithFormField("notes", "Mailed");
        // The Content-Type given here does not replace the multipart type set by the form body,
        // while UserKey is still sent.
        request.WithHeaders(new QueryHeaders { { "Content-Type", "application/json" }, { "UserKey", "MA-1" } });
        using var response = await request.SendAsync();

        Assert.True(response.IsSuccessStatusCode);
        Assert.StartsWith("POST /api/v1/Document/notes/7 HTTP/1.1", server.Requests[0]);
        Assert.Contains("Content-Type: multipart/form-data; boundary=", server.Requests[0]);
        Assert.Contains("UserKey: MA-1", server.Requests[0]);
    }
}
