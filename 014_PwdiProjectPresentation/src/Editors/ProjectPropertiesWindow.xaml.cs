/*
 * A modal properties dialog owned through the native handle ProjectBrowserViewModel.MainWindow.
 * After loading, focus moves to the first focusable control. OK returns true, while Cancel closes
 * without setting DialogResult, so ShowDialog returns false.
 */
using System.Resources;
using System.Security;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;
using PwdiProjectPresentation.ProjectPresentation;

namespace PwdiProjectPresentation.Editors
{
    /// <summary>
    /// Interaction logic for ProjectPropertiesWindow.xaml
    /// </summary>
    public partial class ProjectPropertiesWindow: Window
    {
        public ProjectPropertiesWindow()
        {        
            // The owner is assigned before InitializeComponent, so it applies as soon as the
            // window is shown.
            System.Windows.Interop.WindowInteropHelper helper = new System.Windows.Interop.WindowInteropHelper(this);
            helper.Owner = ProjectBrowserViewModel.MainWindow;
            InitializeComponent();
            this.Loaded +=
                (sender, e) =>
                {                   
                    this.MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
                };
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
