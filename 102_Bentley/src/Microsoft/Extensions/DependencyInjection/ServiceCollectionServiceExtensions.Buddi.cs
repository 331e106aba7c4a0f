using System;
using Bentley.ConnectCoreLibs.Providers;
using Bentley.ConnectCoreLibs.Providers.Abstractions;
using Microsoft.Extensions.Caching.Distributed;
using Microsoft.Extensions.Caching.Memory;
using Microsoft.Extensions.DependencyInjection.Extensions;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Logging.Abstractions;

namespace Microsoft.Extensions.DependencyInjection
{
    public static partial class ServiceCollectionServiceExtensions
    {
        /// <summary>
        /// Registers the BUDDI url provider as <see cref="IBuddiUrlProvider"/>, with the options that configureOptions sets.
        /// The caches and the HTTP client of the options are used where given, else those of the container (or new ones).
        /// </summary>
        public static void AddBuddiProvider(this IServiceCollection services, Action<BuddiOptions> configureOptions)
        {
            var options = new BuddiOptions();
            configureOptions(options);
            options.Validate();

            services.TryAddSingleton<IBuddiUrlProvider>(sp => new BuddiUrlProvider(
                options.HttpClient,
                options.MemoryCache ?? sp.GetService<IMemoryCache>() ?? new MemoryCache(new MemoryCacheOptions()),
                options.DistributedCache ?? sp.GetService<IDistributedCache>(),
                options,
                sp.GetService<ILogger<BuddiUrlProvider>>() ?? NullLogger<BuddiUrlProvider>.Instance));
        }
    }
}
