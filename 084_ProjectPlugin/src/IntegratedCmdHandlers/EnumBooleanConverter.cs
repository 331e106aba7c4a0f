/*
 * Lets several controls, each given an enum member name as its parameter, represent one enum
 * property. Convert reports whether the bound value equals that member, and ConvertBack returns
 * the member.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    public class EnumBooleanConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter,
                                 CultureInfo culture)
        {
            var parameterString = parameter as string;
            if (parameterString == null)
                return DependencyProperty.UnsetValue;

            // A value that is not a defined member, such as a cast of an unused integer, yields
            // UnsetValue before any parsing happens.
            if (!Enum.IsDefined(value.GetType(), value))
                return DependencyProperty.UnsetValue;

            // The parameter is parsed by name, so "Manual_Center" with Positioning at
            // Manual_Center gives true; a parameter that names no member makes Enum.Parse throw.
            object parameterValue = Enum.Parse(value.GetType(), parameterString);

            return parameterValue.Equals(value);
        }

        public object ConvertBack(object value, Type targetType, object parameter,
                                  CultureInfo culture)
        {
            var parameterString = parameter as string;
            if (parameterString == null)
                return DependencyProperty.UnsetValue;

            return Enum.Parse(targetType, parameterString);
        }
    }
}
