/*
 * Gives one service type its own copy of an options type by reading the named options stored under
 * that type's assembly-qualified name, the name ConfigureService registers under.
 */
using Microsoft.Extensions.Options;

using SupplyChain.Extensions.Caching.Interfaces;

namespace SupplyChain.Extensions.Caching
{
    public class ServiceOptions<TOptions, TService> : IServiceOptions<TOptions, TService> where TOptions : class, new()
    {
        private readonly IOptionsMonitor<TOptions> m_options;

        public ServiceOptions(IOptionsMonitor<TOptions> options)
        {
            m_options = options;
        }

        public TOptions Get()
        {
            // Reads through the monitor on every call, so it returns the current value for that
            // name.
            var serviceOptions = m_options.Get(typeof(TService).AssemblyQualifiedName);

            serviceOptions = serviceOptions ?? m_options.CurrentValue;

            return serviceOptions;
        }
    }
}
