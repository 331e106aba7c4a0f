/*
 * An attached IsOk property that makes a button close its window. Setting it to true subscribes a
 * shared static Click handler, and setting it to false unsubscribes it. On click, the handler
 * walks the logical tree up to the nearest Window, sets DialogResult to true when the thread is
 * modal, and then closes that window.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;

namespace ConnectProjectsIntegration.Ui.Utils
{
    static class ButtonBehavior
    {
        public static readonly DependencyProperty IsOkProperty = DependencyProperty.RegisterAttached(
            "IsOk", 
            typeof(bool), 
            typeof(ButtonBehavior), 
            new PropertyMetadata(false, OnIsOkPropertyChanged));

        public static bool GetIsOk(Button dependencyObj)
        {
            return (bool)dependencyObj.GetValue(IsOkProperty);
        }

        public static void SetIsOk(Button dependencyObj, bool value)
        {
            dependencyObj.SetValue(IsOkProperty, value);
        }

        private static void OnIsOkPropertyChanged(DependencyObject dependencyObj, DependencyPropertyChangedEventArgs eventArgs)
        {
            Button button = dependencyObj as Button;
            // The property can be attached to any element, but only buttons get the behaviour.
            if (null == button)
            {
                return;
            }

            bool isOk = (bool)eventArgs.NewValue;
            if (isOk)
            {
                button.Click += new RoutedEventHandler(OnOkButtonClicked);
            }
            else
            {
                // A new delegate for the same static method compares equal to the one added
                // earlier, so this removes it.
                button.Click -= new RoutedEventHandler(OnOkButtonClicked);
            }
        }

        private static void OnOkButtonClicked(object sender, RoutedEventArgs eventArgs)
        {
            Button senderButton = sender as Button;
            if (null == senderButton)
            {
                return;
            }

            Window parentWindow = FindParentWindow(senderButton);
            if (null == parentWindow)
            {
                return;
            }

            // DialogResult can only be set on a window shown as a dialog. The modality check skips
            // non-modal windows, and the catch covers a modal thread whose own window was not
            // shown as a dialog.
            if (ComponentDispatcher.IsThreadModal)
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

            // Runs whether or not DialogResult was set, so a non-dialog window still closes.
            parentWindow.Close();
        }

        /// <summary>
        /// Recurses through logical parents and returns null when it reaches the top of the logical
        /// tree without finding a Window.
        /// </summary>
        private static Window FindParentWindow(DependencyObject childObject)
        {
            if (null == childObject)
            {
                throw new ArgumentNullException("childObject");
            }

            DependencyObject parentObject = LogicalTreeHelper.GetParent(childObject);
            if (null == parentObject)
            {
                return null;
            }

            Window parentWindow = parentObject as Window;
            if (null != parentWindow)
            {
                return parentWindow;
            }

            return FindParentWindow(parentObject);
        }
    }
}
