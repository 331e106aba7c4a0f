/*
 * Code-behind for a WPF window whose constructor only loads its XAML-defined layout.
 */
using System.Windows;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig
{
    public partial class ScheduleLineDialog : Window
    {
        public ScheduleLineDialog()
        {
            this.InitializeComponent();
        }
    }
}
