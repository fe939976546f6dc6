/*
 * Builds RentvineApiClient instances keyed either by client ID or by user ID. On every call,
 * RentvineCompanyService is asked for the target's base URL and auth string, then a new client is
 * created. Nothing is cached here, so each call repeats both lookups.
 */
using System;
using System.Net.Http;
using System.Threading.Tasks;

namespace Alvinex.Core.Services.Rentvine
{
    public class RentvineApiClientFactory : IRentvineApiClientFactory
    {
        private readonly IHttpClientFactory _httpClientFactory;
        private readonly RentvineCompanyService _rentvineCompanyService;

        public RentvineApiClientFactory(IHttpClientFactory httpClientFactory, RentvineCompanyService rentvineCompanyService)
        {
            _httpClientFactory = httpClientFactory;
            _rentvineCompanyService = rentvineCompanyService;
        }

        /// <summary>
        /// The URL is looked up before the auth string. If the URL is not an absolute URI, the Uri
        /// constructor throws before the auth lookup runs, and the exception propagates to the
        /// caller.
        /// </summary>
        public async Task<RentvineApiClient> CreateForClient(string clientId)
        {
            var url = await _rentvineCompanyService.GetBaseUrlClient(clientId);
            var baseUri = new Uri(url);

            var auth = await _rentvineCompanyService.GetAuthClient(clientId);

            return new RentvineApiClient(_httpClientFactory, auth, baseUri);
        }

        /// <summary>
        /// Follows the same steps as CreateForClient, using the company service's per-user lookups
        /// instead of the per-client ones.
        /// </summary>
        public async Task<RentvineApiClient> CreateForUser(string userId)
        {
            var url = await _rentvineCompanyService.GetBaseUrlUser(userId);
            var baseUri = new Uri(url);

            var auth = await _rentvineCompanyService.GetAuthUser(userId);

            return new RentvineApiClient(_httpClientFactory, auth, baseUri);
        }
    }
}
