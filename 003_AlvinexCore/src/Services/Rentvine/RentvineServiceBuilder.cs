using Microsoft.Extensions.DependencyInjection;

namespace Alvinex.Core.Services.Rentvine
{
    /// <summary>
    /// Takes a service from the container and sets the user or client whose Rentvine company it
    /// talks to.
    /// </summary>
    public class RentvineServiceBuilder : IRentvineServiceBuilder
    {
        private readonly IServiceProvider _serviceProvider;

        public RentvineServiceBuilder(IServiceProvider serviceProvider)
        {
            _serviceProvider = serviceProvider;
        }

        public TService BuildUserId<TService>(string userId) where TService : RentvineServiceBase
        {
            var service = _serviceProvider.GetRequiredService<TService>();
            service.ConfigureUserId(userId);
            return service;
        }

        public TService BuildClientId<TService>(string clientId) where TService : RentvineServiceBase
        {
            var service = _serviceProvider.GetRequiredService<TService>();
            service.ConfigureClientId(clientId);
            return service;
        }
    }
}
