/*
 * Converts a minute count into a TimeSpan string in the constant "c" format and parses it back
 * into minutes, rounded to whole seconds. For example, 90.5 minutes shows as "01:30:30". Input
 * that is not a string, or that does not parse, comes back as null.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.Windows.Data;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.View.Controls
{
    [ValueConversion(typeof(double), typeof(string))]
    public class SliderTimeSpanConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var mins = System.Convert.ToDouble(value);
            var span = TimeSpan.FromMinutes(mins);
            return span.ToString("c", culture);
        }

        [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods")]
        public virtual object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var res = value as string;
            if (res == null)
            {
                return null;
            }
            TimeSpan span;
            if (!TimeSpan.TryParseExact(res, "c", culture, out span))
            {
                return null;
            }
            // The minutes are rounded to whole seconds: "01:30:30.4" gives 90.5067 minutes, times
            // 60 is 5430.4, which rounds to 5430, and dividing by 60 gives 90.5.
            return Math.Round(span.TotalMinutes*60)/60;
        }
    }
}
