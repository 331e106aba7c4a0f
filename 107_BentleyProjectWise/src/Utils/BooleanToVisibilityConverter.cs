/*
 * WPF value converter between booleans and Visibility that maps true to Visible and false to
 * Collapsed. An OppositeValue parameter inverts the mapping in both directions.
 */
using System;
using System.Windows;
using System.Windows.Data;

namespace Bentley.ProjectWise.Utils
{
    class BooleanToVisibilityConverter : System.Windows.Data.IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo cultureInfo)
        {
            // Any value that is not a bool, including null, counts as false and gives Collapsed.
            bool show = false;

            // Get the Value
            if (value is bool)
                show = (bool)value;
            else if (value is bool?)
            {
                bool? nb = (bool?)value;
                show = nb.HasValue ? nb.Value : false;
            }

            // Should we flip the visibility
            if (UseOppositeMode(parameter))
                show = !show;

            return show ? System.Windows.Visibility.Visible : System.Windows.Visibility.Collapsed;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo cultureInfo)
        {
            bool show = false;

            // Visible gives true, and Hidden, Collapsed and values that are not a Visibility give
            // false before any inversion is applied.
            if (value is System.Windows.Visibility)
                show = (((Visibility)value) == System.Windows.Visibility.Visible);

            // Should we flip the visibility
            if (UseOppositeMode(parameter))
                show = !show;

            return show;
        }

        #region Private Members

        private bool UseOppositeMode(object conversionParameter)
        {
            bool result = false;

            // The comparison ignores case, so oppositevalue also inverts; for example, true with
            // that parameter gives Collapsed. Any other parameter, including one that is not a
            // string, throws.
            if (conversionParameter == null)
                result = false;
            else if ((conversionParameter is String) && (string.Compare(OppositeValueKeywordString, (string)conversionParameter, true) == 0))
                result = true;
            else
                throw new ArgumentException("The converter parameter should be null or a '" + OppositeValueKeywordString + "' string.");

            return result;
        }

        #endregion

        #region Private Data

        private const string OppositeValueKeywordString = "OppositeValue";

        #endregion
    }
}
