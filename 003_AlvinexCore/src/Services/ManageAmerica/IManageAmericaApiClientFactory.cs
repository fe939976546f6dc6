/*
 * Asynchronously creates a ManageAmericaApiClient for a given user ID string.
 */
using Alvinex.Core.Models.ManageAmerica;
using System.Threading.Tasks;

namespace Alvinex.Core.Services.ManageAmerica
{
    public interface IManageAmericaApiClientFactory
    {
        Task<ManageAmericaApiClient> Create(string userId);
    }
}
