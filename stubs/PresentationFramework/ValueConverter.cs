// Stand-in for WPF's PresentationFramework (added for the project presentation's tests, 079): the value converter
// interface that the project browser's converters implement.
using System.Globalization;

namespace System.Windows.Data
{
    public interface IValueConverter
    {
        object Convert(object value, Type targetType, object parameter, CultureInfo culture);
        object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture);
    }
}
