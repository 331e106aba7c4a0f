/*
 * Registers the cache accessor factory with dependency injection, and stores per-service option
 * setups as named options. Each setup is keyed by the service type's assembly-qualified name,
 * which ServiceOptions uses for its lookup.
 */
using System;

using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Options;

using SupplyChain.Extensions.Caching.Interfaces;

namespace SupplyChain.Extensions.Caching.Accessibility
{
    public static class RegistryServiceCollectionExtensions
    {
        public static IServiceCollection AddCacheAccessorBuilder(this IServiceCollection services)
        {
            // Transient registration, so each resolution gets a new factory.
            return services.AddTransient<ICacheAccessorFactory, CacheAccessorFactory>();
        }

        public static IServiceCollection ConfigureService<TService, TOptions>(this IServiceCollection services, Action<TOptions> configureOptions) where TOptions : class
        {
            // The name must match the one ServiceOptions<TOptions, TService>.Get looks up, so both
            // sides must use the same TService.
            return services.Configure(typeof(TService).AssemblyQualifiedName, configureOptions);
        }
    }
}
