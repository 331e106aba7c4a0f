/*
 * Attached property for Window. When set to true, it subscribes to the window's Loaded event so
 * that focus moves to the first focusable control once the window loads. Setting it to false
 * removes that handler.
 */
using System.Windows;
using System.Windows.Input;

namespace ConnectProjectsIntegration.Ui.Utils
{
    internal static class WindowBehavior
    {
        /// <summary>
        /// Defaults to false. The callback runs only when the value actually changes, so setting
        /// true twice does not subscribe the handler twice.
        /// </summary>
        public static readonly DependencyProperty FocusFirstControlProperty = DependencyProperty.RegisterAttached("FocusFirstControl", typeof(bool), typeof(WindowBehavior), new PropertyMetadata(false, OnFocusFirstControlPropertyChanged));

        public static bool GetFocusFirstControl(Window dependencyObj)
        {
            return (bool)dependencyObj.GetValue(FocusFirstControlProperty);
        }

        public static void SetFocusFirstControl(Window dependencyObj, bool value)
        {
            dependencyObj.SetValue(FocusFirstControlProperty, value);
        }

        private static void OnFocusFirstControlPropertyChanged(DependencyObject dependencyObj, DependencyPropertyChangedEventArgs eventArgs)
        {
            Window window = dependencyObj as Window;

            // The property has no effect on elements that are not windows.
            if (null == window)
            {
                return;
            }

            bool newValue = (bool)eventArgs.NewValue;

            if (newValue)
            {
                window.Loaded += new RoutedEventHandler(OnFocusFirstControlWindowLoaded);
            }
            else
            {
                // Removing a handler that was never added does nothing, so clearing a property
                // that was never set is harmless.
                window.Loaded -= OnFocusFirstControlWindowLoaded;
            }
        }

        private static void OnFocusFirstControlWindowLoaded(object sender, RoutedEventArgs eventArgs)
        {
            Window window = sender as Window;

            if (null == window)
            {
                return;
            }

            // Moving Next from the window itself lands on the first tab-stop control in tab order.
            window.MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
        }
    }
}
