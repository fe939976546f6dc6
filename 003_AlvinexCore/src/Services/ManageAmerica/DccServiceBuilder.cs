/*
 * Collects paging overrides for one service type and applies them in Build, after resolving the
 * service from the container and giving it the user id. Overrides are passed with isOverride true,
 * so they outlast the service's defaults and any later non-override calls.
 */
using Alvinex.Core.Models.ManageAmerica;
using Microsoft.Extensions.DependencyInjection;
using System.Text.Json;

namespace Alvinex.Core.Services.ManageAmerica
{
    public class DccServiceBuilder<TService>
        where TService : DccServiceBase
    {
        private readonly IServiceProvider _serviceProvider;
        private readonly IManageAmericaApiClientFactory _apiClientFactory;
        
        private bool _isOverridePaging;
        private bool _isOverridePage;
        private int _pageSize = 50;
        private Func<JsonElement, int>? _pagingCountSelector;
        public bool _includeAuth = true;
    
        public DccServiceBuilder(IServiceProvider serviceProvider, IManageAmericaApiClientFactory apiClientFactory)
        {
            _serviceProvider = serviceProvider;
            _apiClientFactory = apiClientFactory;
        }

        public DccServiceBuilder<TService> OverridePaging(Func<JsonElement, int> pagingCountSelector, int pageSize = 50)
        {
            _isOverridePaging = true;
            _pagingCountSelector = pagingCountSelector;
            _pageSize = pageSize;
            return this;
        }

        /// <summary>
        /// Both overloads share _pageSize, so the last call sets it for both. For example,
        /// OverridePaging(sel, 100).OverridePaging(25) builds with selector sel and a page size of
        /// 25.
        /// </summary>
        public DccServiceBuilder<TService> OverridePaging(int pageSize = 50)
        {
            _isOverridePage = true;
            _pageSize = pageSize;
            return this;
        }

        public TService Build(string userId)
        {
            var service = _serviceProvider.GetRequiredService<TService>();
            service.ConfigureUserId(userId);
            
            // A null selector skips this step even when OverridePaging was called.
            if (_isOverridePaging && _pagingCountSelector != null)
            {
                service.ConfigurePaging(_pagingCountSelector, _pageSize, true);
            }

            if (_isOverridePage)
            {
                service.ConfigurePaging(_pageSize, true);
            }
            
            return service;
        }
    }
}
