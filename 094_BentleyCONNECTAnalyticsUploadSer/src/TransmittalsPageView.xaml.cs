/*
 * Code-behind for a WPF user control; its constructor only loads the layout defined in XAML.
 */
using System.Windows.Controls;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.TransmittalsPlugin
{
    /// <summary>
    /// Interaction logic for TransmittalsPageView.xaml
    /// </summary>
    public partial class TransmittalsPageView : UserControl
    {
        public TransmittalsPageView()
        {
            InitializeComponent();
        }
    }
}
