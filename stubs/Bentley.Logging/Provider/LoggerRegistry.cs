// Stand-in for the maker's Bentley.Logging.Provider.LoggerRegistry (added by H12 for Bentley.Deliverables.Common):
// makes the named logger through the registered provider's LoggerFactory.
namespace Bentley.Logging.Provider
{
    /// <summary>Makes named loggers for the registered log interface.</summary>
    public static class LoggerRegistry
    {
        public static ILogger CreateLogger(string name)
        {
            return LoggerFactory.createLogger(name);
        }
    }
}
