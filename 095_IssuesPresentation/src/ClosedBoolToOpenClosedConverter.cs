/*
 * Turns an issue's Closed flag into the localized Open or Closed text for bindings; conversion
 * back is not supported.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace IssuesPresentation
{
    /// <summary>
    /// Open / Closed for an issue's Closed flag
    /// </summary>
    public class ClosedBoolToOpenClosedConverter : IValueConverter
    {
        /// <summary>
        /// Only true gives Closed; false and null both give Open.
        /// </summary>
        public static string Convert(bool? closed)
        {
            return closed == true ? LocalizedStrings.Closed : LocalizedStrings.Open;
        }

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Anything that is not a bool, null included, gives null rather than Open.
            return value is bool ? Convert((bool)value) : null;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
