/*
 * Base class that gives view models INotifyPropertyChanged, with one raise method that takes a
 * property name and one that takes a property lambda.
 */
using System;
using System.ComponentModel;
using System.Linq.Expressions;

namespace Bentley.DSProjectEditor
{
    public class PropertyObservable : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;
        virtual internal void OnPropertyChanged(string propertyName)
        {
            // Copying the delegate first means that an unsubscribe between the check and the call
            // cannot cause a null invocation.
            var handler = PropertyChanged;
            if (handler != null)
                handler(this, new PropertyChangedEventArgs(propertyName));
        }

        internal void OnPropertyChanged<T>(Expression<Func<T>> propertyExpression)
        {
            OnPropertyChanged(PropertySupport.ExtractPropertyName(propertyExpression));
        }
    }
}
