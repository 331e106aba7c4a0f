using Legacy = Bentley.ProjectWise.Logging;

namespace Bentley.ProjectWise.Logging.Managed
{
    public static class LoggingConfig
    {
        /// <summary>
        /// Activates a back-end custom logging provider. 
        /// </summary>
        /// <param name="provider"></param>
        /// <returns></returns>
        public static unsafe int ActivateProvider(LogProviderBase provider)
        {
            return NativeLogging.ActivateCustomProvider((ILogProvider*)provider.Handle.ToPointer());
        }

        /// <summary>
        /// Activates a back-end logging provider.
        /// </summary>
        /// <param name="type"></param>
        /// <param name="flags"></param>
        /// <returns></returns>
        public static int ActivateProvider(LoggingProviderType type, uint flags)
        {
            return NativeLogging.ActivateProvider((Legacy::LoggingProviderType)type, flags);
        }

        /// <summary>
        /// Activates a back-end logging provider.
        /// </summary>
        /// <param name="type"></param>
        /// <returns></returns>
        public static int ActivateProvider(LoggingProviderType type)
        {
            return NativeLogging.ActivateProvider((Legacy::LoggingProviderType)type, 0);
        }

        /// <summary>
        /// Deactivate any active logging providers.
        /// </summary>
        /// <returns></returns>
        public static int DeactivateProvider()
        {
            return NativeLogging.DeactivateProvider();
        }

        /// <summary>
        /// Returns true if a back-end logging provider is active.
        /// </summary>
        public static bool IsProviderActive
        {
            get
            {
                return NativeLogging.IsInitialized();
            }
        }

        /// <summary>
        /// Set the maximum size in bytes for a single log message. Various back-end logging
        /// activation calls will use a default value of 1024 which may or may not be suitable for
        /// your logging purposes.
        /// Note: Setting the size to zero will cause any logged message to be truncated.
        /// </summary>
        /// <param name="size"></param>
        /// <returns></returns>
        public static uint SetMaxMessageSize(uint size)
        {
            return NativeLogging.SetMaxMessageSize(size);
        }

        /// <summary>
        /// Default reasonable size limit
        /// </summary>
        public const uint DEFAULT_LOG_MESSAGE_SIZE_ = 1024;
    }
}
