/*
 * Converts a minute count into a short time-of-day string for the binding's culture, and parses
 * such a string back into minutes after midnight. The derived converter differs only on the way
 * back, where it turns midnight into the end of the day.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.Windows.Data;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.View.Controls
{
    [ValueConversion(typeof(int), typeof(string))]
    public class SliderTimeConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var mins = System.Convert.ToInt32(value);
            // The hour wraps at 24, so 1500 minutes gives 25 % 24 = 1 and 1500 % 60 = 0, which
            // shows as 1:00 AM in en-US.
            var date = new DateTime(2000, 1, 1, mins/60%24, mins%60, 0);
            return date.ToString("t", culture);
        }

        [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods")]
        public virtual object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var res = value as string;

            if (res == null)
            {
                return null;
            }

            DateTime date;

            // Returns null for any text that does not match the culture's short time pattern.
            if (!DateTime.TryParseExact(res, "t", culture, DateTimeStyles.AssumeLocal, out date))
            {
                return null;
            }

            return date.Hour * 60 + date.Minute;
        }
    }

    [ValueConversion(typeof(int), typeof(string))]
    public class SliderTimeConverterTo : SliderTimeConverter
    {
        public override object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var res = base.ConvertBack(value, targetType, parameter, culture) as int?;

            if (!res.HasValue)
            {
                return null;
            }

            // Midnight parses to 0 here but becomes 1440, so an end-of-range value set to "12:00
            // AM" means 24:00 rather than 00:00.
            switch (res)
            {
                case 0: return 24*60;
                default: return res;
            }
        }
    }
}
