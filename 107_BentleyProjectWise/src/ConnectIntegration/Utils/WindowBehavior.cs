/*
 * Lets XAML ask a Window to focus its first focusable control once it loads, through the attached
 * FocusFirstControl property. Setting the property to true hooks a shared static Loaded handler,
 * and setting it to false unhooks it. The handler moves focus one step forward in tab order from
 * the window itself.
 */
using System.Windows;
using System.Windows.Input;

namespace Bentley.ProjectWise.ConnectIntegration.Utils
{
    /*=====================================================================================**//**
    * This class adds behavior (set through XAML) to windows.
    * See https://www.codeproject.com/Articles/38673/The-Behaviors-of-a-WPF-User-Control-Button 
    * for some background and motivation
    +===============+===============+===============+===============+===============+======*/
    internal static class WindowBehavior
    {
        #region Properties -----------------------------------------------------------------
        public static readonly DependencyProperty FocusFirstControlProperty = DependencyProperty.RegisterAttached(
            "FocusFirstControl",typeof(bool), typeof(WindowBehavior), 
            new PropertyMetadata(false, OnFocusFirstControlPropertyChanged));
        #endregion

        #region Public Methods -------------------------------------------------------------
        /// <summary>
        /// Typed to Window so that XAML attaches it only to windows. The change callback repeats
        /// the check for SetValue calls made on other objects.
        /// </summary>
        public static bool GetFocusFirstControl(Window dependencyObj)
        {
            return (bool)dependencyObj.GetValue(FocusFirstControlProperty);
        }

        public static void SetFocusFirstControl(Window dependencyObj, bool value)
        {
            dependencyObj.SetValue(FocusFirstControlProperty, value);
        }
        #endregion

        #region Private Methods ------------------------------------------------------------

        /*---------------------------------------------------------------------------------**//**
        * @bsimethod                             
        +---------------+---------------+---------------+---------------+---------------+------*/
        private static void OnFocusFirstControlPropertyChanged(DependencyObject dependencyObj, DependencyPropertyChangedEventArgs eventArgs)
        {
            Window window = dependencyObj as Window;
            if (null == window)
            {
                // Nothing to do
                return;
            }

            // The callback fires only on a real change of value, so setting true repeatedly adds
            // the handler once. Setting it after the window has loaded has no effect until Loaded
            // is raised again.
            bool addHandler = (bool)eventArgs.NewValue;
            if (addHandler)
            {
                // Register loaded handler
                window.Loaded += OnFocusFirstControlWindowLoaded;
            }
            else
            {
                // Unregister loaded handler
                window.Loaded -= OnFocusFirstControlWindowLoaded;
            }
        }

        /*---------------------------------------------------------------------------------**//**
        * @bsimethod                             
        +---------------+---------------+---------------+---------------+---------------+------*/
        private static void OnFocusFirstControlWindowLoaded(object sender, RoutedEventArgs eventArgs)
        {
            Window window = sender as Window;
            if (null == window)
            {
                // Nothing to do
                return;
            }

            // Next, taken from the window, starts tab traversal at its beginning, so focus lands
            // on the first control that can take it. If none can, MoveFocus returns false, which
            // is ignored here.
            window.MoveFocus(new TraversalRequest(FocusNavigationDirection.Next)); 
        }
        #endregion
    }
}
