/*
 * Code-behind for the main window: it loads the XAML and closes the hosting window when the close
 * button is clicked.
 */
using System.Windows;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.View
{
    public partial class ApplicationMainWindowView
    {
        public ApplicationMainWindowView()
        {
            InitializeComponent();
        }

        private void BtnCloseClick(object sender, RoutedEventArgs e)
        {
            // Finds the window from the clicked element instead of using this; a null result is
            // ignored.
            var window = Window.GetWindow((DependencyObject) sender);
            if (window != null) window.Close();
        }
    }
}
