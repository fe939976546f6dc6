/*
 * Hands out DccServiceBuilder instances from the container. It either builds a service at once
 * with no overrides set, or returns the builder so overrides can be chained before Build.
 */
using Alvinex.Core.Models.ManageAmerica;
using Microsoft.Extensions.DependencyInjection;

namespace Alvinex.Core.Services.ManageAmerica
{
    public class DccServiceBuilderFactory : IDccServiceBuilder
    {
        private readonly IServiceProvider _serviceProvider;

        public DccServiceBuilderFactory(IServiceProvider serviceProvider)
        {
            _serviceProvider = serviceProvider;
        }

        public TService Build<TService>(string userId)
            where TService : DccServiceBase
        {
            // The closed builder type is made at runtime and Build is called through dynamic
            // binding. The builder for TService must therefore be registered in the container, or
            // GetRequiredService throws.
            Type builderType = typeof(DccServiceBuilder<>).MakeGenericType(typeof(TService));
            dynamic builder = _serviceProvider.GetRequiredService(builderType);
            TService service = builder.Build(userId);
            return service;
        }
        
        public DccServiceBuilder<TService> CreateBuilder<TService>()
            where TService : DccServiceBase
        {
            Type builderType = typeof(DccServiceBuilder<>).MakeGenericType(typeof(TService));
            var builder = (DccServiceBuilder<TService>)_serviceProvider.GetRequiredService(builderType);
            return builder;
        }
    }
}
