/*
 * Lets XAML mark a Button as an OK button through the attached IsOk property. Setting IsOk to true
 * hooks a Click handler, and setting it to false unhooks it. On click the handler walks up the
 * logical tree to the enclosing Window. It sets DialogResult to true when a modal loop is running
 * on the thread, then closes that window. The handler is one shared static method, so it serves
 * every button that opts in.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;

namespace Bentley.ProjectWise.ConnectIntegration.Utils
{
    /*=====================================================================================**//**
    * This class adds behavior (set through XAML) of buttons within the ui.
    * See https://www.codeproject.com/Articles/38673/The-Behaviors-of-a-WPF-User-Control-Button 
    * for some background and motivation
    +===============+===============+===============+===============+===============+======*/
    internal static class ButtonBehavior
    {
        #region Properties -----------------------------------------------------------------
        public static readonly DependencyProperty IsOkProperty = DependencyProperty.RegisterAttached("IsOk",
        typeof(bool), typeof(ButtonBehavior), new PropertyMetadata(false, OnIsOkPropertyChanged));
        #endregion

        #region Public Methods -------------------------------------------------------------
        /// <summary>
        /// Typed to Button so that XAML attaches IsOk only to buttons. The change callback below
        /// still checks the type, because SetValue can be called on any DependencyObject.
        /// </summary>
        public static bool GetIsOk(Button dependencyObj)
        {
            return (bool) dependencyObj.GetValue(IsOkProperty);
        }

        public static void SetIsOk(Button dependencyObj, bool value)
        {
            dependencyObj.SetValue(IsOkProperty, value);
        }
        #endregion

        #region Private Methods ------------------------------------------------------------

        /*---------------------------------------------------------------------------------**//**
        * @bsimethod                             
        +---------------+---------------+---------------+---------------+---------------+------*/
        private static void OnIsOkPropertyChanged(DependencyObject dependencyObj, DependencyPropertyChangedEventArgs eventArgs)
        {
            Button button = dependencyObj as Button;
            if (null == button)
            {
                // Nothing to do
                return;
            }

            // WPF calls this callback only when the value actually changes, so setting true
            // repeatedly does not hook the handler twice on one button.
            bool addHandler = (bool) eventArgs.NewValue;
            if (addHandler)
            {
                // Register click handler
                button.Click += OnOkButtonClicked;
            }
            else
            {
                // Unregister click handler
                button.Click -= OnOkButtonClicked;
            }
        }

        /*---------------------------------------------------------------------------------**//**
        * @bsimethod                             
        +---------------+---------------+---------------+---------------+---------------+------*/
        private static void OnOkButtonClicked(object sender, RoutedEventArgs eventArgs)
        {
            Button button = sender as Button;
            if (null == button)
            {
                // Nothing to do
                return;
            }

            Window parentWindow = FindParentWindow(button);
            if (null == parentWindow)
            {
                return;
            }

            // IsThreadModal reports any modal loop on the thread, not necessarily this window's. A
            // window opened with Show from inside another dialog therefore still reaches the
            // DialogResult setter, which throws there and is caught below.
            bool isModal = ComponentDispatcher.IsThreadModal;
            if (isModal)
            {
                try
                {
                    parentWindow.DialogResult = true;
                }
                catch (InvalidOperationException)
                {
                    // The parent window itself was not shown as a dialog
                }
            }

            // Close runs in both branches, so a window shown without ShowDialog also closes.
            // Setting DialogResult on a real dialog already starts closing it.
            parentWindow.Close();
        }

        /*---------------------------------------------------------------------------------**//**
        * @bsimethod                             
        +---------------+---------------+---------------+---------------+---------------+------*/
        private static Window FindParentWindow(DependencyObject childObject)
        {
            if (null == childObject)
            {
                throw new ArgumentNullException("childObject");
            }

            // Only the logical tree is followed. A button linked to its ancestors solely through
            // the visual tree, such as one inside a template, finds no window, and the click then
            // does nothing.
            DependencyObject parentObject = LogicalTreeHelper.GetParent(childObject);

            // Check if we reached the root
            if (null == parentObject)
            {
                return null;
            }
            else
            {
                Window parentWindow = parentObject as Window;
                if (null != parentWindow)
                {
                    return parentWindow;
                }
                else
                {
                    // The recursion depth equals the number of logical ancestors between the
                    // button and its window.
                    return FindParentWindow(parentObject);
                }
            }
        }
        #endregion
    }
}
