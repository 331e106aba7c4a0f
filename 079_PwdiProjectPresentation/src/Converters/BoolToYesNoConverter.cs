/*
 * Turns a bound value into one of three localized texts. A bool true or false gives Yes or No, and
 * any other value gives Not set. Converting back is not supported.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace PwdiProjectPresentation.Converters
{
    /// <summary>
    /// Yes / No for a bool, Not set for anything else
    /// </summary>
    public class BoolToYesNoConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Null and values of any other type fail the bool test, so they fall through to Not
            // set.
            if (value is bool) return (bool)value ? LocalizedStrings.BoolToYesNoConverter_Convert_Yes : LocalizedStrings.BoolToYesNoConverter_Convert_No;
            return LocalizedStrings.BoolToYesNoConverter_Convert_Not_Set;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Throwing here means bindings that use this converter must be one-way.
            throw new NotSupportedException();
        }
    }
}
