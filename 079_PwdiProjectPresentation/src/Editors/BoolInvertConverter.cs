/*
 * Value converter that negates a bool in both directions, so a bool property can drive a binding
 * that needs the opposite value.
 */
using System;
using System.Globalization;
using System.Windows.Data;


namespace PwdiProjectPresentation.Editors
{
    public class BoolInvertConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return !(bool)value;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return !(bool)value;

        }
    }
}
