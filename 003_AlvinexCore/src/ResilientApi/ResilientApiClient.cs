namespace Alvinex.Core.ResilientApi;

/// <summary>
/// Base of the API clients: each request goes through the named HttpClient that
/// AddResilientHttpClient registers (with its retry handlers), against the given base address or,
/// without one, the named client's own BaseAddress.
/// </summary>
public class ResilientApiClient
{
    private readonly string _clientName;
    private readonly IHttpClientFactory _httpClientFactory;
    private readonly Uri? _baseUri;

    public ResilientApiClient(string clientName, IHttpClientFactory httpClientFactory, Uri? baseUri = null)
    {
        _clientName = clientName;
        _httpClientFactory = httpClientFactory;
        _baseUri = baseUri;
    }

    public ApiRequestBuilder PrepareRequest(HttpMethod httpMethod, string endpoint)
    {
        var httpClient = _httpClientFactory.CreateClient(_clientName);
        return new ApiRequestBuilder(httpClient, _baseUri ?? httpClient.BaseAddress, httpMethod, endpoint);
    }
}
