/*
 * Two one-way WPF value converters for the editor's views; ConvertBack always throws
 * NotSupportedException.
 */
using System;
using System.Globalization;
using System.IO;
using System.Windows.Data;

namespace Bentley.DSProjectEditor
{
    /// <summary>
    /// A path or moniker shown as its file name
    /// </summary>
    public class PathToFileNameConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var path = value as string;
            // A non-string value gives null, and null or empty text is returned unchanged.
            if (string.IsNullOrEmpty(path)) return path;
            int separator = path.LastIndexOfAny(new[] { '\\', '/' });
            // Cuts at the last '\' or '/': "a/b\c.dgn" becomes "c.dgn", and text with no separator
            // is returned whole.
            return separator < 0 ? path : path.Substring(separator + 1);
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }

    /// <summary>
    /// A validation severity shown as text
    /// </summary>
    public class SeverityToStringConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Anything other than an ErrorSeverity gives null.
            if (!(value is ErrorSeverity)) return null;
            var severity = (ErrorSeverity)value;
            // Only Error uses localised text; every other severity shows its enum name.
            return severity == ErrorSeverity.Error ? Localisation.Error : severity.ToString();
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
