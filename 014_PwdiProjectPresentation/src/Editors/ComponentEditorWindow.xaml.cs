/*
 * A modal editor window whose owner is the main window. OK sets DialogResult to true and closes.
 * Cancel only closes, so DialogResult stays unset and the caller can tell which button ended the
 * dialog.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using PwdiProjectPresentation.ProjectPresentation;

namespace PwdiProjectPresentation.Editors
{
    /// <summary>
    /// Interaction logic for ComponentEditorWindow.xaml
    /// </summary>
    public partial class ComponentEditorWindow
    {
        /// <summary>
        /// Creates a new instance of the <see cref="ComponentEditorWindow"/> class.
        /// </summary>
        public ComponentEditorWindow()
        {
            // The owner is set before InitializeComponent, so the window opens already tied to the
            // main window.
            new WindowInteropHelper(this) {Owner = ProjectBrowserViewModel.MainWindow.Handle};
            InitializeComponent();

            // SourceInitialized fires once the native window handle exists, which is the point
            // where the minimize and maximize buttons can be removed.
            this.SourceInitialized += (x, y) => this.HideMinimizeAndMaximizeButtons();
            // Once the window is loaded, moves keyboard focus to the first focusable control, so
            // the user can type without clicking.
            this.Loaded += (sender, e) => MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
            Close();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }
    }
}
