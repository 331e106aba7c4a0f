/*
 * A small modal dialog that asks for a name and, when ShowDescription is set, a description. The
 * constructor attaches it to the main window's native handle before the XAML is built. It also
 * schedules focus and title-bar changes for once the window exists. OK closes with a true
 * DialogResult only if the optional ValidateName callback accepts the text. Cancel closes without
 * setting a result. The text handler keeps OK disabled while the name is empty.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using PwdiProjectPresentation.ProjectPresentation;
using System.Windows.Interop;

namespace PwdiProjectPresentation.Editors
{
    public partial class RenameWindow : Window
    {

        private bool _textSetupMade;

        public delegate bool ValidateNameDelegate(string name);

        public RenameWindow()
        {
            // Owner is set by native handle through WindowInteropHelper, so
            // ProjectBrowserViewModel.MainWindow is used here as a window handle, not a WPF
            // Window.
            var window = new WindowInteropHelper(this);
            window.Owner = ProjectBrowserViewModel.MainWindow;

            InitializeComponent();

            // Once loaded, focus moves to the first focusable control in tab order, so the user
            // can type at once.
            Loaded += (sender, e) => MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
            // SourceInitialized fires after the native window handle exists, which the title-bar
            // button change relies on.
            SourceInitialized += (x, y) => { WindowExtensions.HideMinimizeAndMaximizeButtons(this); };
        }

        public ValidateNameDelegate ValidateName { get; set; }

        public bool ShowDescription
        {
            get
            {
                return descriptionTb.Visibility == Visibility.Visible;
            }
            set
            {
                descriptionTb.Visibility = value ? Visibility.Visible : Visibility.Collapsed;
                descriptionInput.Visibility = value ? Visibility.Visible : Visibility.Collapsed;
            }
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            // If the validator rejects the text, the dialog stays open. With no validator, any
            // text is accepted.
            if (ValidateName != null && !ValidateName(txtName.Text))
                return;
            this.DialogResult = true;
            Close();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            // DialogResult is left unset, so ShowDialog returns false.
            this.Close();
        }

        private void TextBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            // Only the first text change selects all the text, for example when the caller fills
            // in the current name. Later edits leave the selection to the user.
            if (!_textSetupMade)
            {
                _textSetupMade = true;
                txtName.SelectAll();
            }
            Ok.IsEnabled = !String.IsNullOrEmpty(txtName.Text);
        }
    }
}
