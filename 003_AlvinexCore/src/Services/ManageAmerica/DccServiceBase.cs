/*
 * Holds the per-instance state that every remote service shares: the user id, a lazily created API
 * client, and the auth and paging settings that BuildRequest folds into each request builder. The
 * constructor applies defaults. After that, each Configure method can be called with isOverride
 * true to fix a setting so that later calls without the flag are ignored. A builder applies its
 * overrides right after resolving a service, and service methods may adjust settings afterwards.
 * BuildRequest must come after ConfigureUserId, or it throws.
 */
using Alvinex.Core.Models.ManageAmerica;
using Alvinex.Core.ResilientApi;
using Microsoft.Extensions.Primitives;
using Microsoft.Net.Http.Headers;
using System.Text.Json;

namespace Alvinex.Core.Services.ManageAmerica
{
    public abstract class DccServiceBase
    {
        private static readonly int DEFAULT_PAGE_SIZE = 50;

        private readonly IManageAmericaApiClientFactory _apiClientFactory;
        private ManageAmericaApiClient? _apiClient;
        /// <summary>
        /// Each flag is set by an override call, and nothing in this class clears it, so an
        /// override lasts for the life of the instance.
        /// </summary>
        protected bool _overridePagingConfigured;
        protected bool _overridePageSizeOnly;
        protected bool _overrideAutoPaging;
        protected bool _overrideEnableAuth;
        private Func<JsonElement, int>? _pagingCountSelector;
        private int _pageSize = DEFAULT_PAGE_SIZE;
        private bool _autoPaging;
        private bool _enabledAuth;

        protected string UserId { get; private set; } = null!;

        protected virtual void ConfigureBeforeDefaults()
        {
            //nothing at this time
        }

        protected DccServiceBase(IManageAmericaApiClientFactory factory)
        {
            _apiClientFactory = factory;
            // Runs inside the base constructor, so a derived override executes before the derived
            // constructor body. ConfigureDefaults follows; its paging call yields to a selector
            // that was installed there with isOverride true.
            ConfigureBeforeDefaults();
            ConfigureDefaults();
        }

        internal void ConfigureDefaults()
        {
            _enabledAuth = true;
            // This is a non-override call, so it yields to a paging override already set. Auth and
            // auto paging are assigned directly and have no such protection.
            ConfigurePaging( json => json.GetProperty("totalCount").GetInt32(), 50, false);
            _autoPaging = false;
        }

        internal void ConfigureUserId(string userId)
        {
            UserId = userId;
        }

        public void ConfigureAuth(bool enabled, bool isOverride = false)
        {
            if (_overrideEnableAuth && !isOverride)
            {
                return;
            }
            _enabledAuth = enabled;
            if (isOverride)
            {
                _overrideEnableAuth = true;
            }
        }

        public void ConfigurePaging(Func<JsonElement, int> selector, int? pageSize = null, bool isOverride = false)
        {
            // An override call with a selector also marks the page size as overridden. A later
            // non-override ConfigurePaging(int) is then ignored too, and BuildRequest sends the
            // page size.
            if (_overridePagingConfigured && !isOverride)
            {
                return;
            }
            _pagingCountSelector = selector;
            // A null page size falls back to 50.
            _pageSize = pageSize ?? DEFAULT_PAGE_SIZE;
            if (isOverride)
            {
                _overridePagingConfigured = true;
                _overridePageSizeOnly = true;
            }
        }

        public void ConfigurePaging(int pageSize, bool isOverride = false)
        {
            if (_overridePageSizeOnly && !isOverride)
            {
                return;
            }
            _pageSize = pageSize;
            if (isOverride)
            {
                _overridePageSizeOnly = true;
            }
        }

        public void ConfigureAutoPaging(bool enabled, bool isOverride = false)
        {
            if (_overrideAutoPaging && !isOverride)
            {
                return;
            }
            _autoPaging = enabled;
            if (isOverride)
            {
                _overrideAutoPaging = true;
            }
        }

        protected bool UseAutoPaging => _autoPaging;
        protected bool UsePagingOnly => !_autoPaging && _pagingCountSelector == null;
        protected bool UsePaging => _pagingCountSelector != null;
        protected int PageSize => _pageSize;
        protected Func<JsonElement, int> PagingCountSelector => _pagingCountSelector!;

        protected async Task<ManageAmericaApiClient> GetApiClient()
        {
            // The client is created once per instance on first use and reused afterwards, so
            // UserId must be set before the first request.
            if (_apiClient == null)
            {
                _apiClient = await _apiClientFactory.Create(UserId);
            }
            return _apiClient;
        }

        protected async Task<ApiRequestBuilder> BuildRequest(string endpoint, HttpMethod? httpMethod = null)
        {
            // UserId is set only through ConfigureUserId, which the builder calls; a service
            // created any other way fails here.
            if (UserId == null)
            {
                throw new InvalidOperationException("UserId must be configured before making requests.");
            }

            httpMethod ??= HttpMethod.Get;
            var client = await GetApiClient();
            var builder = client.PrepareRequest(httpMethod, endpoint);

            if (_enabledAuth)
            {
                builder.WithHeaders(await client.GetAuthHeaders());
            }

            // Auto paging passes the count selector and page size to the builder. A selector is
            // always present after construction because the defaults install one.
            if (_autoPaging)
            {
                builder.WithAutoPaging(PagingCountSelector, _pageSize);
            }

            // The page size is sent explicitly only after an override has been applied.
            if (_overridePageSizeOnly)
            {
                builder.WithPageSize(_pageSize);
            }

            return builder;
        }

        private static string GetBoundary(MediaTypeHeaderValue contentType, int lengthLimit)
        {
            StringSegment boundary = HeaderUtilities.RemoveQuotes(contentType.Boundary);

            if (StringSegment.IsNullOrEmpty(boundary))
            {
                throw new InvalidDataException("Missing content-type boundary.");
            }

            if (boundary.Length > lengthLimit)
            {
                throw new InvalidDataException(
                    $"Multipart boundary length limit {lengthLimit} exceeded.");
            }
                
            string retVal = boundary.ToString();
            return retVal;
        }
    }
}
