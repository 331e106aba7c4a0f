/*
 * Code-behind for ProcessingSchedulePageView; its constructor only loads the layout defined in its
 * XAML.
 */
using System.Windows.Controls;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.View
{
    /// <summary>
    /// Interaction logic for ProcessingSchedulePageView.xaml
    /// </summary>
    public partial class ProcessingSchedulePageView : UserControl
    {
        public ProcessingSchedulePageView()
        {
            InitializeComponent();
        }
    }
}
