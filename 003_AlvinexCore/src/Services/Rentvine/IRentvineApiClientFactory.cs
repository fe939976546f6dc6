/*
 * Asynchronously creates a RentvineApiClient keyed by either a user ID or a client ID, both
 * strings.
 */
using System.Threading.Tasks;

namespace Alvinex.Core.Services.Rentvine
{
    public interface IRentvineApiClientFactory
    {
        Task<RentvineApiClient> CreateForUser(string userId);
        Task<RentvineApiClient> CreateForClient(string clientId);
    }
}
