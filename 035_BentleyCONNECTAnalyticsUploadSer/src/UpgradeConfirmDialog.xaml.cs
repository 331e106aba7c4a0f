/*
 * Code-behind for another WPF window; its constructor just builds the XAML-declared content.
 */
using System.Windows;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig
{
    public partial class UpgradeConfirmDialog : Window
    {
        public UpgradeConfirmDialog()
        {
            this.InitializeComponent();
        }
    }
}
