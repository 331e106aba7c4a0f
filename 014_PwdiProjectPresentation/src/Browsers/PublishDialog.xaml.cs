/*
 * Code-behind for a modal publish dialog whose DataContext is a PublishVM. OK and From Disk both
 * close with a true DialogResult, and From Disk also sets FromDiskSelected so the two can be told
 * apart. Cancel closes without setting a result.
 */
using System;
using System.Windows;
using PwdiProjectPresentation.ProjectPresentation;

namespace PwdiProjectPresentation.Browsers
{
    public partial class PublishDialog
    {
        public PublishDialog(IntPtr handle)
        {
            var wnd = new System.Windows.Interop.WindowInteropHelper(this);
            // A zero handle falls back to the main application window as owner.
            wnd.Owner = handle == IntPtr.Zero ? ProjectBrowserViewModel.MainWindow : handle;

            InitializeComponent();

            SourceInitialized += (x, y) => this.HideMinimizeAndMaximizeButtons();
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
            Close();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        public PublishVM PublishVM { get { return DataContext as PublishVM; } set { DataContext = value; } }
        
        private void FromDisk_Click(object sender, RoutedEventArgs e)
        {
            PublishVM.FromDiskSelected = true;
            DialogResult = true;
            Close();
        }
    }
}
