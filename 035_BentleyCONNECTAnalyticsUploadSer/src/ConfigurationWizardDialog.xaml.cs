/*
 * Code-behind for a WPF window whose constructor only builds the markup-defined content through
 * InitializeComponent.
 */
using System.Windows;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig
{
    /// <summary>
    /// Interaction logic for ConfigurationWizardDialog.xaml
    /// </summary>
    public partial class ConfigurationWizardDialog : Window
    {
        public ConfigurationWizardDialog()
        {
            InitializeComponent();
        }
    }
}
