/*
 * Code-behind for the modal window where the user confirms attach options. The hooks assign
 * AttachReferenceVm, which serves as its DataContext, and read the outcome from ShowDialog.
 */
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;
using ZalteRenPresentation;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    public partial class AttachReferenceWindow
    {
        public AttachReferenceWindow()
        {
            var interopHelper = new WindowInteropHelper(this) { Owner = Application.MainWindow };
            InitializeComponent();
            Loaded += (sender, e) => MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
            // The minimize and maximize buttons are hidden once the native window exists, which is
            // guaranteed by the time SourceInitialized fires.
            SourceInitialized += (x, y) => this.HideMinimizeAndMaximizeButtons();
        }

        public AttachReferenceVm AttachReferenceVm
        {
            get { return DataContext as AttachReferenceVm; }
            set { DataContext = value; }
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
            Close();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            // Closing without setting DialogResult makes ShowDialog return false, which the hooks
            // treat as a cancel.
            Close();
        }

        public static bool OnlyNumeric(string text)
        {
            var regex = new Regex("([0-9]+[.])?[0-9]+|[.]");
            return regex.IsMatch(text);
        }

        private void TextBox_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            // Input that contains neither a digit nor a dot is swallowed: typing 7 or . passes
            // through, while typing x is blocked.
            e.Handled = !OnlyNumeric(e.Text);
        }
    }
}
