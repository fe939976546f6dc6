/*
 * Builds DccServiceBase-derived services for a user ID, or returns a typed DccServiceBuilder.
 */
namespace Alvinex.Core.Services.ManageAmerica
{
    public interface IDccServiceBuilder {
        TService Build<TService>(string userId) where TService : DccServiceBase;
        DccServiceBuilder<TService> CreateBuilder<TService>() where TService : DccServiceBase;
    }
}
