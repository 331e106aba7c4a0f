/*
 * Code-behind for a WPF window whose constructor only builds the markup-defined content through
 * InitializeComponent.
 */
using System.Windows;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig
{
    /// <summary>
    /// Interaction logic for AuthenticationBrowserDialog.xaml
    /// </summary>
    public partial class AuthenticationBrowserDialog : Window
    {
        public AuthenticationBrowserDialog()
        {
            InitializeComponent();
        }
    }
}
