using Microsoft.Extensions.Logging;

namespace Bentley.Deliverables.Common.Logging
{
    /// <summary>
    /// Generic Provider class to wrap for all loggers.
    /// </summary>
    /// <seealso cref="Microsoft.Extensions.Logging.ILoggerProvider" />
    public class BentleyLoggerProvider : ILoggerProvider
    {
        public ILogger CreateLogger(string categoryName)
        {
            return new BentleyLogger(categoryName);
        }

        public void Dispose()
        {
        }
    }
}
