/*
 * Creates API clients per user. Each Create call looks up the remote company id for the user id
 * and builds a new client around the shared HTTP client factory and token manager. DccServiceBase
 * caches the client per service instance, so this runs at most once per service.
 */
using Alvinex.Core.Models.ManageAmerica;

namespace Alvinex.Core.Services.ManageAmerica
{
    public class ManageAmericaApiClientFactory : IManageAmericaApiClientFactory
    {
        private readonly IHttpClientFactory _httpClientFactory;
        private readonly DccApiTokenManager _dccApiTokenManager;
        private readonly ManageAmericaCompanyService _manageAmericaCompanyService;

        public ManageAmericaApiClientFactory(IHttpClientFactory httpClientFactory, DccApiTokenManager dccApiTokenManager, ManageAmericaCompanyService manageAmericaCompanyService)
        {
            _httpClientFactory = httpClientFactory;
            _dccApiTokenManager = dccApiTokenManager;
            _manageAmericaCompanyService = manageAmericaCompanyService;
        }

        public async Task<ManageAmericaApiClient> Create(string userId)
        {
            var manageAmericaId = await _manageAmericaCompanyService.GetManageAmericaId(userId);
            return new ManageAmericaApiClient(_httpClientFactory, _dccApiTokenManager, manageAmericaId);
        }
    }
}
