using System.Globalization;

namespace Bentley.Deliverables.Gateway.Helpers
{
    /// <summary>
    /// Formats a (resource) format string with its arguments: <c>Resources.History_X.Format(a, b)</c>.
    /// </summary>
    internal static class StringFormatExtensions
    {
        public static string Format(this string format, params object[] args)
        {
            return string.Format(CultureInfo.CurrentCulture, format, args);
        }
    }
}
