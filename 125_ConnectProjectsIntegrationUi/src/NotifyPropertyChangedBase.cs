using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;

namespace ConnectProjectsIntegration.Ui
{
    /// <summary>
    /// This base class implements INotifyPropertyChanged. 
    /// Derived from this class can call the NotifyPropertyChanged method to raise this event..
    /// This allows control binders or other callers to subscribed for notification about this object's property changes.
    /// </summary>
    public class NotifyPropertyChangedBase
        : INotifyPropertyChanged
    {
        #region Methods

        protected void NotifyPropertyChanged([CallerMemberName] string propertyName = "")
        {
            PropertyChangedEventHandler eventHandlersCopy = PropertyChanged;

            if (null != eventHandlersCopy)
            {
                eventHandlersCopy(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        /// <summary>
        /// Update the value of the property and notify about the change.
        /// Does not update the value if the newValue is the same reference as the current.
        /// </summary>
        /// <param name="target">Variable to update with the newValue</param>
        /// <param name="value">New value to assign to the target</param>
        /// <param name="propertyName">The property that was updated</param>
        protected void SetPropertyAndNotify<TProperty>(ref TProperty target, TProperty value, [CallerMemberName] string propertyName = "")
        {
            if (object.ReferenceEquals(value, target))
            {
                // Nothing changed
                return;
            }

            target = value;
            NotifyPropertyChanged(propertyName);
        }

        #region INotifyPropertyChanged implementation

        public event PropertyChangedEventHandler PropertyChanged;

        #endregion

        #endregion
    }
}
