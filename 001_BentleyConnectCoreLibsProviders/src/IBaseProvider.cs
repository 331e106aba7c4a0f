using Microsoft.Extensions.Logging;

namespace Bentley.ConnectCoreLibs.Providers
{
    public interface IBaseProvider
    {
        /// <summary>
        /// Gets or sets the ILogger instance used by the provider for logging.
        /// </summary>
        ILogger Logger { get; set; }

        /// <summary>
        /// Gets or sets a flag to indicate that we are logging before a request. The default is false.
        /// </summary>
        bool LogBeforeRequest { get; set; }

        bool LogOnFailure { get; set; }
        /// <summary>
        /// Gets or sets a flag to indicate that we are logging after a request. The default is false.
        /// </summary>
        bool LogAfterRequest { get; set; }

        /// <summary>
        /// When set to true, the normal (thrown) exceptions are trapped and logged as a warning. A null value is returned if a failure has occurred. The default setting is false.
        /// </summary>
        bool SilentFailures { get; set; }
    }
}
