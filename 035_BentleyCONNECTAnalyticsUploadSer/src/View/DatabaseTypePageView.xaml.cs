/*
 * Code-behind for DatabaseTypePageView; its constructor only loads the layout defined in its XAML.
 */
using System.Windows.Controls;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.View
{
    /// <summary>
    /// Interaction logic for DatabaseTypePageView.xaml
    /// </summary>
    public partial class DatabaseTypePageView : UserControl
    {
        public DatabaseTypePageView()
        {
            InitializeComponent();
        }
    }
}
