/*
 * Two one-way WPF converters colour text by the form of a string. It is blue when a moniker starts
 * with "pw:" or an id starts with "::ODMA", and red otherwise. Red also covers null, non-string
 * and empty values, and ConvertBack is not supported.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using System.Windows.Media;

namespace Bentley.DSProjectEditor
{
    public class MonikerToFontColorConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (!(value is string str)|| string.IsNullOrEmpty(str))
            {
                return Brushes.Red;
            }

            // StartsWith here is culture-sensitive and case-sensitive, so "PW:" or "::odma" gives
            // red.
            return str.StartsWith("pw:") ? Brushes.Blue : Brushes.Red;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
    
    public class OmdaIdToFontColorConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (!(value is string str)|| string.IsNullOrEmpty(str))
            {
                return Brushes.Red;
            }

            return str.StartsWith("::ODMA") ? Brushes.Blue : Brushes.Red;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
