/*
 * Declares per-service access to an options class with a parameterless constructor.
 */
namespace SupplyChain.Extensions.Caching.Interfaces
{
    public interface IServiceOptions<TOptions, TService> where TOptions : class, new()
    {
        TOptions Get();
    }
}
