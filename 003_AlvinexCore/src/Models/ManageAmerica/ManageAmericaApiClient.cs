using Alvinex.Core.ResilientApi;
using Alvinex.Core.Services.ManageAmerica;
using System.Net.Http;
using System.Threading.Tasks;


namespace Alvinex.Core.Models.ManageAmerica
{
    /// <summary>
    /// Client for interacting with the Manage America API.
    /// Handles authentication, resilience, and request building for Manage America endpoints.
    /// </summary>
    public class ManageAmericaApiClient : ResilientApiClient
    {
        /// <summary>
        /// Supplies the bearer token for each request, looked up by the user key.
        /// </summary>
        private readonly DccApiTokenManager _dccApiTokenManager;
        private readonly string? _userKey;

        /// <summary>
        /// Initializes a new instance of the <see cref="ManageAmericaApiClient"/> class.
        /// </summary>
        /// <param name="httpClientFactory">The HTTP client factory.</param>
        /// <param name="dccApiTokenManager">The Manage America API token manager.</param>
        /// <param name="userKey">The user key for API requests.</param>
        public ManageAmericaApiClient(IHttpClientFactory httpClientFactory, DccApiTokenManager dccApiTokenManager, string? userKey) : base("ManageAmericaApi", httpClientFactory)
        {
            _dccApiTokenManager = dccApiTokenManager;
            _userKey = userKey;
        }

        /// <summary>
        /// Gets the authentication headers for Manage America API requests.
        /// </summary>
        /// <returns>A <see cref="QueryHeaders"/> dictionary containing the required headers.</returns>
        public async Task<QueryHeaders> GetAuthHeaders()
        {
            // A fresh token lookup runs on every call, so each request carries whatever token the
            // manager currently holds for this user key.
            var apiToken = await GetToken(_userKey!);
            return new QueryHeaders()
            {
                { "Content-Type", "application/json" },
                { "Authorization", $"Bearer {apiToken}" },
                { "UserKey", _userKey ?? string.Empty }
            };
        }

        /// <summary>
        /// Returns null when the token manager has no token, which would yield a bare "Bearer "
        /// header.
        /// </summary>
        private async Task<string?> GetToken(string userKey)
        {            
            return await _dccApiTokenManager.GetToken(userKey!);
        }
    }
}
