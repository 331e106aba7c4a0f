using System;

namespace Bentley.ProjectWise.ConnectIntegration
{
    /// <summary>
    /// A default implementation for property change events.
    /// </summary>
    public class NotifyPropertyChangedBase : System.ComponentModel.INotifyPropertyChanged
    {
        /// <summary>
        /// <see cref="System.ComponentModel.PropertyChangedEventHandler"/> implementation.
        /// </summary>
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Conveniance method to raise <see cref="PropertyChanged"/>.
        /// </summary>
        protected void NotifyPropertyChanged([System.Runtime.CompilerServices.CallerMemberName] string propertyName = "")
        {
            var propertyChanged = PropertyChanged;
            if (propertyChanged != null)
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Sets the member targeted by the parameter target to the value of the parameter value and raises a <see cref="PropertyChanged"/> event with the parameter 'propertyName'.
        /// </summary>
        protected void SetPropertyAndNotify<TProperty>(ref TProperty target, TProperty value, [System.Runtime.CompilerServices.CallerMemberName] string propertyName = "")
        {
            if (object.ReferenceEquals(target, value))
                return;

            target = value;
            NotifyPropertyChanged(propertyName);
        }
    }

    /// <summary>
    /// Event raised to signal that an error happened and described the error in more detail.
    /// </summary>
    class ErrorEventArgs : EventArgs
    {
        /// <summary>
        /// Factory method to create an instance of this class and set the error message and/or the error details and/or the exception.
        /// </summary>
        public static ErrorEventArgs Create(string errorMessage, string errorDetails = null, Exception exception = null)
        {
            var result = new ErrorEventArgs();
            result.ErrorMessage = errorMessage;
            result.ErrorDetails = errorDetails;
            result.Exception = exception;
            return result;
        }

        /// <summary>
        /// Non-public default construction.
        /// </summary>
        private ErrorEventArgs()
        {
        }

        /// <summary>
        /// Gets the error message describing the error on a Ui-level.
        /// </summary>
        public string ErrorMessage { get; private set; }

        /// <summary>
        /// Gets the error details describing the error on a highly technical level.
        /// </summary>
        public string ErrorDetails { get; private set; }

        /// <summary>
        /// Gets the exeption.
        /// </summary>
        public Exception Exception { get; private set; }
    }
}
