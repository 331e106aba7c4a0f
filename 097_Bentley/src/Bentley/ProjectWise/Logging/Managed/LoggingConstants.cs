/*
 * Holds the string names of provider configuration options and the severity names that can be
 * given as values; MockLogProvider.SetOption stores any such name and value pair in its options
 * dictionary without checking either.
 */
namespace Bentley.ProjectWise.Logging.Managed
{
    /// <summary>
    /// Names of provider configuration options.
    /// </summary>
    public static class CONFIG_OPTION
    {
        public const string DEFAULT_SEVERITY = "DEFAULT_SEVERITY";
        public const string OUTPUT_FILE = "OUTPUT_FILE";
        public const string CONFIG_FILE = "CONFIG_FILE";
        public const string CONFIG_REFRESH = "CONFIG_REFRESH";
    }

    /// <summary>
    /// Values for provider configuration options.
    /// </summary>
    public static class CONFIG_VALUE
    {
        /// <summary>
        /// These are plain strings naming the SEVERITY levels, and nothing shown here converts
        /// between them and the enum.
        /// </summary>
        public const string SEVERITY_FATAL = "FATAL";
        public const string SEVERITY_ERROR = "ERROR";
        public const string SEVERITY_WARNING = "WARNING";
        public const string SEVERITY_INFO = "INFO";
        public const string SEVERITY_DEBUG = "DEBUG";
        public const string SEVERITY_TRACE = "TRACE";
    }
}
