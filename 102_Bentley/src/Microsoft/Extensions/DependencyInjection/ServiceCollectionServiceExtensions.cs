/*
 * Registers the URL directory provider with default settings by calling AddBuddiProvider with a
 * configuration callback that changes no option.
 */
using Bentley.ConnectCoreLibs.Providers;
using Bentley.ConnectCoreLibs.Providers.Abstractions;

namespace Microsoft.Extensions.DependencyInjection
{
    public static partial class ServiceCollectionServiceExtensions
    {
        public static void AddBuddiProvider(this IServiceCollection services)
        {
            AddBuddiProvider(services, opts =>
            {
                // Leave empty by default 
            });
        }
    }
}
