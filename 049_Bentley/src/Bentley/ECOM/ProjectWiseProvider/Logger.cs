using Bentley.Logging;
using Bentley.ECSystem.Logging;

namespace Bentley.ECOM.ProjectWiseProvider
{
    /// <summary>
    /// Centralized logging class for all ProjectWiseProvider.dll logging
    /// </summary>
    public class Logger
    {

        static Logger()
        {
            m_logInstance = LoggerManager.CreateLogger("Bentley.ECOM.ProjectWiseProvider");
        }

        // Disable public construction
        private Logger()
        {
        }

        /// <summary>
        /// Logger instance.
        /// </summary>
        public static ILogger Instance
        {
            get
            {
                return m_logInstance;
            }
        }

        private static ILogger m_logInstance;
    }
}
