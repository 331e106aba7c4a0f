/*
 * Dialog window that shows an AttachReferenceVm as its DataContext. It is owned by the host main
 * window and sets DialogResult to true only on OK. Its text input is filtered by OnlyNumeric.
 */
using System.Windows;
using ProjectWise.Integrations.Common.Utils;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using System.Text.RegularExpressions;
using PwdiProjectPresentation;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    /// <summary>
    /// Interaction logic for AttachReferenceWindow.xaml
    /// </summary>
    public partial class AttachReferenceWindow : Window
    {
        public AttachReferenceWindow()
        {
            // Just in case...
            WindowInteropHelper helper = new WindowInteropHelper(this);
            // Sets the owner through the interop handle before the content loads, so the dialog is
            // tied to the host main window.
            helper.Owner = Application.MainWindow;

            InitializeComponent();

            // Focus first edit control.
            this.Loaded += (sender, e) => MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));

            // Remove maximize & minimize buttons
            SourceInitialized += (x, y) => this.HideMinimizeAndMaximizeButtons();
        }

        public AttachReferenceVm AttachReferenceVm
        {
            get { return DataContext as AttachReferenceVm; }
            set { DataContext = value; }
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            // Cancel leaves DialogResult unset, so only this path makes ShowDialog report true.
            DialogResult = true;
            Close();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        public static bool OnlyNumeric(string text)
        {
            // The pattern is not anchored, so IsMatch is true when the text contains any digit or
            // dot anywhere: for one typed character, "5" and "." pass and "x" fails.
            Regex regex = new Regex("([0-9]+[.])?[0-9]+|[.]");
            return regex.IsMatch(text);
        }

        private void TextBox_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            // Marking the event handled stops the rejected character from reaching the text box.
            e.Handled = !OnlyNumeric(e.Text);
        }
    }
}
