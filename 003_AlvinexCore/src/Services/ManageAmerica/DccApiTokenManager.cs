/*
 * Returns a cached bearer token for a user key while its stored expiry is still ahead. Otherwise
 * it posts a client-credentials form, with the key as the UserKey header, to connect/token through
 * ManageAmericaAuthApiClient and caches what comes back. The dictionary is shared by every caller
 * of this instance, so its cache lasts only as long as the instance does.
 */
using Alvinex.Core.Models.ManageAmerica;
using Microsoft.Extensions.Configuration;
using System.Collections.Concurrent;
using System.Text.Json;

namespace Alvinex.Core.Services.ManageAmerica
{
    /// <summary>
    /// Gets bearer tokens for the DCC API from the ManageAmerica token service (client credentials
    /// ManageAmerica:ClientId / ManageAmerica:ClientSecret from configuration, one token per user
    /// key) and keeps each until a minute before it expires.
    /// </summary>
    public class DccApiTokenManager
    {
        private readonly IHttpClientFactory _httpClientFactory;
        private readonly IConfiguration _configuration;
        /// <summary>
        /// Entries are keyed by user key and are only added or overwritten, never removed.
        /// </summary>
        private readonly ConcurrentDictionary<string, (string Token, DateTimeOffset ExpiresAt)> _tokens = new();

        public DccApiTokenManager(IHttpClientFactory httpClientFactory, IConfiguration configuration)
        {
            _httpClientFactory = httpClientFactory;
            _configuration = configuration;
        }

        public async Task<string?> GetToken(string userKey)
        {
            // Two callers that miss at the same moment each request a token, and the later write
            // replaces the earlier entry.
            if (_tokens.TryGetValue(userKey, out var cached) && cached.ExpiresAt > DateTimeOffset.UtcNow)
            {
                return cached.Token;
            }

            var request = new ManageAmericaAuthApiClient(_httpClientFactory).PrepareRequest(HttpMethod.Post, "connect/token");
            request.WithHeaders(new() { { "UserKey", userKey } });
            request.WithContent(new FormUrlEncodedContent(new Dictionary<string, string>
            {
                { "grant_type", "client_credentials" },
                { "client_id", _configuration["ManageAmerica:ClientId"] ?? string.Empty },
                { "client_secret", _configuration["ManageAmerica:ClientSecret"] ?? string.Empty }
            }));

            var response = await request.SendAsync<JsonElement>();
            // A reply that is not a JSON object, or has no access_token, gives null and caches
            // nothing, so the next call asks again.
            if (response.ValueKind != JsonValueKind.Object || !response.TryGetProperty("access_token", out var token))
            {
                return null;
            }

            // Without expires_in, one hour is assumed. For example, expires_in 3600 keeps the
            // token for 3540 seconds, while expires_in 60 or less stores an expiry that has
            // already passed.
            var expiresIn = response.TryGetProperty("expires_in", out var seconds) ? seconds.GetInt32() : 3600;
            _tokens[userKey] = (token.GetString()!, DateTimeOffset.UtcNow.AddSeconds(expiresIn - 60));
            return token.GetString();
        }
    }
}
