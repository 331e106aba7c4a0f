// Stand-in for the maker's Bentley.Logging.Provider.ILogProvider and ILogProviderContext (added by H20 for
// Bentley.NativeLogging.Provider): the provider contract that a logging configuration loads, and the per-logger
// context it hands back.
namespace Bentley.Logging.Provider
{
    /// <summary>A log provider.</summary>
    public interface ILogProvider
    {
    }

    /// <summary>The context a log provider keeps for one logger.</summary>
    public interface ILogProviderContext
    {
    }
}
