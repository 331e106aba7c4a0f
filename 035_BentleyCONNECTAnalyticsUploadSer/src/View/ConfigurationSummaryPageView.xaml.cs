/*
 * Code-behind for a user control whose content and bindings all come from XAML; the constructor
 * only loads that markup.
 */
using System.Windows.Controls;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.View
{
    /// <summary>
    /// Interaction logic for ConfigurationSummaryPageView.xaml
    /// </summary>
    public partial class ConfigurationSummaryPageView : UserControl
    {
        public ConfigurationSummaryPageView()
        {
            InitializeComponent();
        }
    }
}
