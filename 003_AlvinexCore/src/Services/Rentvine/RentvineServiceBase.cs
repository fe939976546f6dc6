/*
 * Records which user or client a Rentvine service acts for, builds that party's API client on
 * first use, and adds the client's auth headers to each request it prepares. The two Configure
 * methods are called by the builder after the service is resolved, and a request made before
 * either of them throws.
 */
using Alvinex.Core.ResilientApi;

namespace Alvinex.Core.Services.Rentvine
{
    /// <summary>
    /// The shared request setup for the Rentvine services: the API client of the user or client the
    /// builder set, and its auth headers on every request.
    /// </summary>
    public abstract class RentvineServiceBase
    {
        private readonly IRentvineApiClientFactory _apiClientFactory;
        /// <summary>
        /// Null until the first request, and set back to null by each Configure call.
        /// </summary>
        private RentvineApiClient? _apiClient;

        protected RentvineServiceBase(IRentvineApiClientFactory rentvineApiClientFactory)
        {
            _apiClientFactory = rentvineApiClientFactory;
        }

        protected string? UserId { get; private set; }
        protected string? ClientId { get; private set; }

        internal void ConfigureUserId(string userId)
        {
            UserId = userId;
            // Clearing the other id and the cached client makes the next request build a client
            // for this id instead of reusing the previous one.
            ClientId = null;
            _apiClient = null;
        }

        internal void ConfigureClientId(string clientId)
        {
            ClientId = clientId;
            UserId = null;
            _apiClient = null;
        }

        /// <summary>
        /// The client is created once per service instance and cached.
        /// </summary>
        protected async Task<RentvineApiClient> GetApiClient()
        {
            if (_apiClient == null)
            {
                // UserId is tried first, but the Configure methods leave only one of the two ids
                // set.
                if (UserId != null)
                {
                    _apiClient = await _apiClientFactory.CreateForUser(UserId);
                }
                else if (ClientId != null)
                {
                    _apiClient = await _apiClientFactory.CreateForClient(ClientId);
                }
                else
                {
                    // This is reached when the service is resolved from the container directly
                    // rather than through the builder.
                    throw new InvalidOperationException("A user id or client id must be configured before making requests.");
                }
            }
            return _apiClient;
        }

        protected async Task<ApiRequestBuilder> BuildRequest(string endpoint, HttpMethod? httpMethod = null)
        {
            httpMethod ??= HttpMethod.Get;
            var client = await GetApiClient();
            var builder = client.PrepareRequest(httpMethod, endpoint);
            // GetAuthHeaders is awaited again for every request and is not cached here.
            builder.WithHeaders(await client.GetAuthHeaders());
            return builder;
        }
    }
}
