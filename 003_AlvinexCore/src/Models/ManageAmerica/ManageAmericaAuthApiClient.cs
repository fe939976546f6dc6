using Alvinex.Core.ResilientApi;
using System.Net.Http;

namespace Alvinex.Core.Models.ManageAmerica
{
    /// <summary>
    /// Client for authenticating with the Manage America API.
    /// Handles authentication and token retrieval for Manage America endpoints.
    /// </summary>
    public class ManageAmericaAuthApiClient : ResilientApiClient
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="ManageAmericaAuthApiClient"/> class.
        /// </summary>
        /// <param name="httpClientFactory">The HTTP client factory.</param>
        public ManageAmericaAuthApiClient(IHttpClientFactory httpClientFactory) : base("ManageAmericaAuthApi", httpClientFactory)
        {
        }
    }
}
