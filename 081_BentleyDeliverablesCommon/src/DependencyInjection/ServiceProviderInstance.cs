/*
 * Builds a single dependency injection container once, during type initialization:
 * CreateServiceProvider registers services into a new ServiceCollection through ConfigureServices
 * and builds the provider, and Instance hands that same provider to every caller.
 */
using System;
using Bentley.ConnectCoreLibs.Providers;
using Bentley.Deliverables.Common.Helpers;
using Bentley.Deliverables.Common.Logging;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;

namespace Bentley.Deliverables.Common.DependencyInjection
{
    public static partial class ServiceProviderInstance
    {
        private static IServiceProvider CreateServiceProvider()
        {
            var serviceCollection = new ServiceCollection();
            ConfigureServices(serviceCollection);
            return serviceCollection.BuildServiceProvider();
        }

        public static IServiceProvider Instance { get; } = CreateServiceProvider();
    }
}
