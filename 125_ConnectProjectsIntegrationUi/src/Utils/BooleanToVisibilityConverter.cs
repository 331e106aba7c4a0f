/*
 * WPF value converter that maps a bool to Visible or Collapsed, and maps back from Visibility to
 * bool. The converter parameter "OppositeValue", compared case-insensitively, inverts the mapping
 * in both directions. Any input that is not a bool counts as false, so null shows as Collapsed.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace ConnectProjectsIntegration.Ui.Utils
{
    internal class BooleanToVisibilityConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo cultureInfo)
        {
            bool result = false;

            if (value is bool)
            {
                result = (bool)value;
            }
            else if (value is bool?)
            {
                bool? nullableBool = (bool?)value;
                result = nullableBool.HasValue ? nullableBool.Value : false;
            }

            if (UseOppositeMode(parameter))
            {
                result = !result;
            }

            // Hidden is never produced; false always collapses the element so it takes no layout
            // space.
            return result ? Visibility.Visible : Visibility.Collapsed;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo cultureInfo)
        {
            bool result = false;

            if (value is Visibility)
            {
                // Hidden and Collapsed both convert back to false.
                result = ((Visibility)value == Visibility.Visible);
            }

            if (UseOppositeMode(parameter))
            {
                result = !result;
            }

            return result;
        }

        private bool UseOppositeMode(object conversionParameter)
        {
            if (null == conversionParameter)
            {
                return false;
            }

            if ((conversionParameter is string) &&
                string.Compare("OppositeValue", (string)conversionParameter, true) == 0)
            {
                return true;
            }

            // Any non-null parameter other than "OppositeValue" throws, so a mistyped parameter
            // fails during conversion instead of being ignored. For example, "oppositevalue"
            // inverts, "Opposite" throws, and null does not invert.
            throw new ArgumentException("The converter parameter should be null or a 'OppositeValue' string.");
        }
    }
}
