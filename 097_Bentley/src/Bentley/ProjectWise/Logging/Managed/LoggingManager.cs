using System.Linq;
using Legacy = Bentley.ProjectWise.Logging;

namespace Bentley.ProjectWise.Logging.Managed
{
    /// <summary>
    /// Managed interface to the ILoggingManager.
    /// </summary>
    public static class LoggingManager
    {
        /// <summary>
        /// Explicitly delete a cached logger.
        /// In practice this is rarely needed as logging providers delete loggers 
        /// on shutdown.
        /// Loggers can not be deleted from logging providers, use this function to remove cached
        /// loggers in the logging manager.
        /// </summary>
        /// <param name="logger">A pointer to a logger originally obtained from GetLogger</param>
        /// <returns>a return code</returns>
        public static unsafe int DestroyUncachedLogger(ILogger logger)
        {
            return NativeLogging.DestroyUncachedLogger((Legacy::ILogger*)logger.Handle.ToPointer());
        }

        /// <summary>
        /// Inform logging manager pWise is deleting the ILogger.
        /// </summary>   
        /// <param name="logger">A pointer to a logger originally obtained from GetLogger</param>
        /// <returns>0 = sucess, 1 = logger not found, -1 = invalid arg</returns>
        public static unsafe int ReleaseLogger(ILogger logger)
        {
            return NativeLogging.ReleaseLogger((Legacy::ILogger*)logger.Handle.ToPointer());
        }
    }
}
