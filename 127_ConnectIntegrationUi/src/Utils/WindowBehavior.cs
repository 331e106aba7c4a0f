/*
 * Attached property for a Window: when set to true it hooks the window's Loaded event, so that
 * once the window loads, focus moves to the first element in tab order that can take it. Setting
 * it back to false unhooks the handler.
 */
using System.Windows;
using System.Windows.Input;

namespace ConnectIntegration.Ui.Utils
    {
    internal static class WindowBehavior
        {
        // Attached property "FocusFirstControl"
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
            if (null == window)
                return;

            bool focusFirstControl = (bool)eventArgs.NewValue;
            // The callback runs only on real value changes, so assigning true again never adds a
            // second Loaded subscription.
            if (focusFirstControl)
                {
                window.Loaded += OnFocusFirstControlWindowLoaded;
                return;
                }

            window.Loaded -= OnFocusFirstControlWindowLoaded;
            }

        private static void OnFocusFirstControlWindowLoaded(object sender, RoutedEventArgs eventArgs)
            {
            Window window = sender as Window;
            if (null == window)
                return;

            // Requesting Next from the window itself picks its first focusable element in tab
            // order.
            window.MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
            }
        }
    }
