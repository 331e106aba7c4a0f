/*
 * A WPF modal window that edits an AttachReferenceVm bound as its DataContext. It is owned by a
 * native window handle. OK sets DialogResult to true, which SetAttachOptions checks. A text input
 * filter accepts only numeric characters.
 */
using System;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;
using ProjectWise.Integrations.Common.Utils;
using MessageBox = System.Windows.MessageBox;

namespace ProjectWise.Integrations.Common.UI
{
    public partial class AttachReferenceWindow
    {
        public AttachReferenceWindow(IntPtr parentWindow)
        {
            // The interop owner is set to the native handle, so the modal window stays above that
            // parent.
            var windowInterop = new WindowInteropHelper(this) { Owner = parentWindow };

            InitializeComponent();

            // After load, focus moves to the first focusable control.
            Loaded += delegate { MoveFocus(new TraversalRequest(FocusNavigationDirection.Next)); };
            SourceInitialized += (x, y) => this.HideMinimizeAndMaximizeButtons();
        }

        public AttachReferenceVm AttachReferenceVm
        {
            get { return DataContext as AttachReferenceVm; }
            set { DataContext = value; }
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            // This true value is what ShowDialog returns to SetAttachOptions.
            DialogResult = true;

            Close();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            // Closing without setting DialogResult makes ShowDialog return false, so nothing is
            // written back.
            Close();
        }

        public static bool OnlyNumeric(string text)
        {
            // IsMatch searches the whole text, so any text containing a digit or a dot passes: "7"
            // and "." are accepted, "x" is not.
            var regex = new Regex("([0-9]+[.])?[0-9]+|[.]");

            return regex.IsMatch(text);
        }

        private void TextBox_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            // Setting Handled to true drops the typed text before it reaches the box.
            e.Handled = !OnlyNumeric(e.Text);
        }
    }
}
