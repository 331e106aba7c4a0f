using System;
using Bentley.Deliverables.Common.Helpers;
using Bentley.Deliverables.Common.Logging;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Logging.Abstractions;

namespace Bentley.Deliverables.Common.DependencyInjection
{
    public static partial class ServiceProviderInstance
    {
        /// <summary>
        /// The services of the Deliverables parts: loggers that write through <see cref="BentleyLoggerProvider"/>, the region
        /// configuration and the URL discovery service (its address is the setting Features\Buddi\Uri).
        /// </summary>
        private static void ConfigureServices(IServiceCollection services)
        {
            services.AddLogging(builder => builder.AddProvider(new BentleyLoggerProvider()));
            services.AddSingleton<BuddiConfiguration>();
            services.AddBuddiProvider(options =>
            {
                options.Uri = FeatureConfiguration.RetrieveSetting(Guid.Empty, "Buddi", "Uri", options.Uri);
                options.Region = new BuddiConfiguration(NullLogger<BuddiConfiguration>.Instance).CurrentRegion;
            });
        }
    }
}
