/*
 * Code-behind for ConfigurationWizardView; its constructor only loads the layout defined in its
 * XAML.
 */
using System.Windows.Controls;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.View
{
    /// <summary>
    /// Interaction logic for ConfigurationWizardView.xaml
    /// </summary>
    public partial class ConfigurationWizardView : UserControl
    {
        public ConfigurationWizardView()
        {
            InitializeComponent();
        }
    }
}
