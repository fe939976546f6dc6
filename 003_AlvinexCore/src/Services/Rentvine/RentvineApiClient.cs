/*
 * A resilient API client bound to one Rentvine base URI, registered with the HTTP client factory
 * under the name "RentvineApi". It holds one auth string and produces a Basic Authorization header
 * from it.
 */
using Alvinex.Core.ResilientApi;
using Microsoft.Extensions.Logging;
using System;
using System.Net.Http;
using System.Threading.Tasks;

namespace Alvinex.Core.Services.Rentvine
{
    public class RentvineApiClient : ResilientApiClient
    {
        private readonly string _auth;
        public RentvineApiClient(IHttpClientFactory httpClientFactory, string auth, Uri baseUri) : base("RentvineApi", httpClientFactory, baseUri)
        {
            _auth = auth;
        }

        /// <summary>
        /// The header value is "Basic " followed by the stored string unchanged, so that string
        /// must already be the encoded credential. Task.FromResult lets this synchronous result fit
        /// the async signature.
        /// </summary>
        public async Task<QueryHeaders> GetAuthHeaders()
        {
            var token = _auth;

            return await Task.FromResult(new QueryHeaders
            {
                { "Authorization", "Basic "+ token }
            });

        }
    }

}
