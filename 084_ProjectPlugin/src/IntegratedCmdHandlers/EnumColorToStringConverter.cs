/*
 * A one-way WPF converter that turns an AttachColors value into its localized label for display.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    public class EnumColorToStringConverter: IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter,
                                 CultureInfo culture)
        {
            // Only the three listed members have labels; any other value falls through to the
            // empty string.
            switch ((AttachColors) value)
            {
                case AttachColors.Invert:
                    return LocalizedStrings.EnumColorToStringConverter_Convert_Invert;
                case AttachColors.Preserve:
                    return LocalizedStrings.EnumColorToStringConverter_Convert_Preserve;
                case AttachColors.BlackAndWhite:
                    return LocalizedStrings.EnumColorToStringConverter_Convert_Balck_And_White;

            }
            return "";
        }

        public object ConvertBack(object value, Type targetType, object parameter,
                                  CultureInfo culture)
        {
            // A label cannot be turned back into a value, so bindings using this converter must
            // not push from target to source.
            throw new NotSupportedException();
        }
    }
}
