/*
 * Builds RentvineServiceBase-derived services from either a user ID or a client ID, matching the
 * two factory entry points.
 */
namespace Alvinex.Core.Services.Rentvine
{
    public interface IRentvineServiceBuilder
    {
        TService BuildUserId<TService>(string userId) where TService : RentvineServiceBase;
        TService BuildClientId<TService>(string clientId) where TService : RentvineServiceBase;

    }
}
