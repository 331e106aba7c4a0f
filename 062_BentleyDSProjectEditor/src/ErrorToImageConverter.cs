/*
 * Turns a binding value holding a ValidationError, or a collection of them, into a relative image
 * path picked by severity. A collection is reduced to its largest severity first. Null yields the
 * question-mark image. Conversion runs one way only.
 */
using System;
using System.Windows;
using System.Windows.Data;
using System.Collections.Generic;
using System.Linq;
using System.Collections;

namespace Bentley.DSProjectEditor
    {
    public class ErrorToImageConverter : IValueConverter
        {
        public object Convert(object value, Type targetType,
           object parameter, System.Globalization.CultureInfo culture)
            {
            if (null == value)
                return "Images\\question.png";

            ErrorSeverity errorSeverity;

            if (value is ValidationError)
                errorSeverity = ((ValidationError) value).ErrorSeverity;
            else if (value is ICollection  && ((ICollection) value).Count > 0)
                errorSeverity  = ((ICollection)value).Cast<ValidationError>().Max(e => e.ErrorSeverity);
            else 
                return null;

            switch (errorSeverity)
                {
                case ErrorSeverity.Error:
                    return "Images\\error.png";
                case ErrorSeverity.Warning:
                    return "Images\\Warning.png";
                case ErrorSeverity.Info:
                    return "Images\\info.png";
                // Any severity not listed above falls back to the info image.
                default:
                    return "Images\\info.png";
                }
            
	        }

        public object ConvertBack(object value, Type targetType,
          object parameter, System.Globalization.CultureInfo culture)
            {
            // Image paths cannot be mapped back to errors, so reverse binding throws.
            throw new NotImplementedException();
            }
        }
    }
