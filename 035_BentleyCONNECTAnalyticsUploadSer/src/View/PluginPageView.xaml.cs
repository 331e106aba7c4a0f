/*
 * Code-behind for PluginPageView; its constructor only loads the layout defined in its XAML.
 */
using System.Windows.Controls;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.View
{
    /// <summary>
    /// Interaction logic for PluginPageView.xaml
    /// </summary>
    public partial class PluginPageView : UserControl
    {
        public PluginPageView()
        {
            InitializeComponent();
        }
    }
}
