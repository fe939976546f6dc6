using Alvinex.Core.Models.Common;
using System.Globalization;
using System.Net.Http.Headers;
using System.Text.Json;

namespace Alvinex.Core.ResilientApi;

/// <summary>
/// Collects one request (route, query, headers, body) and sends it, once or page by page.
/// Pages are asked for with the "pageNumber" and "pageSize" query values, counting from 1.
/// </summary>
public class ApiRequestBuilder
{
    public const string PageNumberParameter = "pageNumber";
    public const string PageSizeParameter = "pageSize";

    private static readonly JsonSerializerOptions JsonOptions = new(JsonSerializerDefaults.Web);

    private readonly HttpClient _httpClient;
    private readonly Uri? _baseUri;
    private readonly HttpMethod _httpMethod;
    private readonly string _endpoint;
    private readonly List<string> _routeSegments = new();
    private readonly List<KeyValuePair<string, string>> _parameters = new();
    private readonly QueryHeaders _headers = new();
    private HttpContent? _content;
    private MultipartFormDataContent? _form;
    private Func<JsonElement, int>? _totalCountSelector;
    private int? _pageSize;

    public ApiRequestBuilder(HttpClient httpClient, Uri? baseUri, HttpMethod httpMethod, string endpoint)
    {
        _httpClient = httpClient;
        _baseUri = baseUri;
        _httpMethod = httpMethod;
        _endpoint = endpoint;
    }

    public ApiRequestBuilder WithHeaders(QueryHeaders headers)
    {
        _headers.AddRange(headers);
        return this;
    }

    /// <summary>
    /// SendPagedAsync then reads the record total from the first page with the selector and
    /// fetches the further pages of pageSize records each.
    /// </summary>
    public ApiRequestBuilder WithAutoPaging(Func<JsonElement, int> totalCountSelector, int pageSize)
    {
        _totalCountSelector = totalCountSelector;
        _pageSize = pageSize;
        return this;
    }

    public ApiRequestBuilder WithPageSize(int pageSize)
    {
        _pageSize = pageSize;
        return this;
    }

    /// <summary>
    /// A null value is left off the query.
    /// </summary>
    public ApiRequestBuilder AddParameter(string name, object? value)
    {
        if (value != null)
        {
            _parameters.Add(new(name, Convert.ToString(value, CultureInfo.InvariantCulture) ?? string.Empty));
        }
        return this;
    }

    public ApiRequestBuilder AddParameters(IEnumerable<KeyValuePair<string, string>> parameters)
    {
        foreach (var parameter in parameters)
        {
            AddParameter(parameter.Key, parameter.Value);
        }
        return this;
    }

    /// <summary>
    /// Appends an escaped segment to the endpoint's path.
    /// </summary>
    public ApiRequestBuilder AddRouteSegment(object segment)
    {
        _routeSegments.Add(Uri.EscapeDataString(Convert.ToString(segment, CultureInfo.InvariantCulture) ?? string.Empty));
        return this;
    }

    public ApiRequestBuilder WithFormField(string name, string value)
    {
        Form.Add(new StringContent(value), name);
        return this;
    }

    public ApiRequestBuilder WithFile(string name, Stream content, string fileName, string? contentType)
    {
        var fileContent = new StreamContent(content);
        fileContent.Headers.ContentType = new MediaTypeHeaderValue(string.IsNullOrEmpty(contentType) ? "application/octet-stream" : contentType);
        Form.Add(fileContent, name, fileName);
        return this;
    }

    public ApiRequestBuilder WithContent(HttpContent content)
    {
        _content = content;
        return this;
    }

    private MultipartFormDataContent Form => _form ??= new MultipartFormDataContent();

    /// <summary>
    /// Sends the request and hands back the response as it is, whatever its status.
    /// </summary>
    public Task<HttpResponseMessage> SendAsync(QueryHeaders? headers = null, HttpCompletionOption completionOption = HttpCompletionOption.ResponseContentRead, CancellationToken cancellationToken = default)
    {
        return SendPageAsync(null, headers, completionOption, cancellationToken);
    }

    /// <summary>
    /// Sends the request and reads the body as T: a string gives the text, a Stream the body
    /// bytes, anything else is read as JSON. An empty body gives default; a failure status throws.
    /// </summary>
    public async Task<T?> SendAsync<T>(QueryHeaders? headers = null, CancellationToken cancellationToken = default)
    {
        using var response = await SendPageAsync(null, headers, HttpCompletionOption.ResponseContentRead, cancellationToken);
        return await ReadAsync<T>(response, cancellationToken);
    }

    /// <summary>
    /// Sends the request and returns the body stream with the file name the server gives in
    /// Content-Disposition. A failure status throws; no body gives a null stream.
    /// </summary>
    public async Task<StreamInfo> SendAsyncForStream(QueryHeaders? headers = null, CancellationToken cancellationToken = default)
    {
        var response = await SendPageAsync(null, headers, HttpCompletionOption.ResponseHeadersRead, cancellationToken);
        await EnsureSuccess(response, cancellationToken);

        var disposition = response.Content.Headers.ContentDisposition;
        var fileName = (disposition?.FileNameStar ?? disposition?.FileName)?.Trim('"');
        var hasBody = response.StatusCode != System.Net.HttpStatusCode.NoContent && response.Content.Headers.ContentLength != 0;
        return new StreamInfo
        {
            ContentStream = hasBody ? await response.Content.ReadAsStreamAsync(cancellationToken) : null!,
            FileName = string.IsNullOrEmpty(fileName) ? null! : fileName,
            MediaType = response.Content.Headers.ContentType?.MediaType!
        };
    }

    public async Task<T> SendSinglePageAsync<T>(int pageNumber, QueryHeaders? headers = null, CancellationToken cancellationToken = default)
    {
        using var response = await SendPageAsync(pageNumber, headers, HttpCompletionOption.ResponseContentRead, cancellationToken);
        return (await ReadAsync<T>(response, cancellationToken))!;
    }

    /// <summary>
    /// Fetches the first page and, with auto paging, every further page the record total asks
    /// for: 120 records at 50 a page are pages 1 to 3.
    /// </summary>
    public async Task<IList<T>> SendPagedAsync<T>(QueryHeaders? headers = null, CancellationToken cancellationToken = default)
    {
        var pages = new List<T>();
        string firstBody;
        using (var response = await SendPageAsync(1, headers, HttpCompletionOption.ResponseContentRead, cancellationToken))
        {
            await EnsureSuccess(response, cancellationToken);
            firstBody = await response.Content.ReadAsStringAsync(cancellationToken);
        }
        if (string.IsNullOrWhiteSpace(firstBody))
        {
            return pages;
        }

        using var firstJson = JsonDocument.Parse(firstBody);
        pages.Add(firstJson.RootElement.Deserialize<T>(JsonOptions)!);

        if (_totalCountSelector != null && _pageSize > 0)
        {
            var totalCount = _totalCountSelector(firstJson.RootElement);
            var totalPages = (totalCount + _pageSize.Value - 1) / _pageSize.Value;
            for (var page = 2; page <= totalPages; page++)
            {
                pages.Add(await SendSinglePageAsync<T>(page, headers, cancellationToken));
            }
        }

        return pages;
    }

    private async Task<HttpResponseMessage> SendPageAsync(int? pageNumber, QueryHeaders? headers, HttpCompletionOption completionOption, CancellationToken cancellationToken)
    {
        using var request = new HttpRequestMessage(_httpMethod, BuildUri(pageNumber));
        request.Content = _content ?? _form;

        foreach (var header in headers == null ? _headers : _headers.Concat(headers))
        {
            // Content headers (Content-Type) go on the body unless it sets its own (a JSON or
            // multipart body does); without a body they are dropped.
            if (!request.Headers.TryAddWithoutValidation(header.Key, header.Value)
                && request.Content != null && !request.Content.Headers.Contains(header.Key))
            {
                request.Content.Headers.TryAddWithoutValidation(header.Key, header.Value);
            }
        }

        return await _httpClient.SendAsync(request, completionOption, cancellationToken);
    }

    private Uri BuildUri(int? pageNumber)
    {
        var path = _endpoint;
        foreach (var segment in _routeSegments)
        {
            path = path.TrimEnd('/') + "/" + segment;
        }

        var query = new List<KeyValuePair<string, string>>(_parameters);
        if (pageNumber != null)
        {
            query.Add(new(PageNumberParameter, pageNumber.Value.ToString(CultureInfo.InvariantCulture)));
        }
        if (_pageSize != null)
        {
            query.Add(new(PageSizeParameter, _pageSize.Value.ToString(CultureInfo.InvariantCulture)));
        }
        if (query.Count > 0)
        {
            path += (path.Contains('?') ? "&" : "?") + string.Join("&", query.Select(x => Uri.EscapeDataString(x.Key) + "=" + Uri.EscapeDataString(x.Value)));
        }

        if (_baseUri == null)
        {
            return new Uri(path, UriKind.RelativeOrAbsolute);
        }

        // The endpoint is taken below the base address's path whether or not it starts with "/".
        var baseText = _baseUri.ToString();
        return new Uri(new Uri(baseText.EndsWith('/') ? baseText : baseText + "/"), path.TrimStart('/'));
    }

    private static async Task<T?> ReadAsync<T>(HttpResponseMessage response, CancellationToken cancellationToken)
    {
        await EnsureSuccess(response, cancellationToken);

        if (typeof(T) == typeof(Stream))
        {
            var buffer = new MemoryStream();
            await response.Content.CopyToAsync(buffer, cancellationToken);
            buffer.Position = 0;
            return (T)(object)buffer;
        }

        var body = await response.Content.ReadAsStringAsync(cancellationToken);
        if (typeof(T) == typeof(string))
        {
            return (T)(object)body;
        }

        return string.IsNullOrWhiteSpace(body) ? default : JsonSerializer.Deserialize<T>(body, JsonOptions);
    }

    private static async Task EnsureSuccess(HttpResponseMessage response, CancellationToken cancellationToken)
    {
        if (!response.IsSuccessStatusCode)
        {
            var body = await response.Content.ReadAsStringAsync(cancellationToken);
            throw new HttpRequestException($"{(int)response.StatusCode} {response.ReasonPhrase}: {body}", null, response.StatusCode);
        }
    }
}
