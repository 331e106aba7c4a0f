/*
 * Code-behind for TrDatabaseTypePageView; its constructor only loads the layout defined in its
 * XAML.
 */
using System.Windows.Controls;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.View
{
    /// <summary>
    /// Interaction logic for TrDatabaseTypePageView.xaml
    /// </summary>
    public partial class TrDatabaseTypePageView : UserControl
    {
        public TrDatabaseTypePageView()
        {
            InitializeComponent();
        }
    }
}
