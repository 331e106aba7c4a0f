/*
 * A dialog that asks how to handle a file: overwrite, create a version, skip, or cancel. The
 * caller sets fileName and dialogParams before showing it. Each button stores its choice in
 * dialogParams.lastFileOperation and closes the window, and the caller then reads the choice back.
 * On closing, the dialog also records whether to ask again for later files.
 */
using PwdiProjectPresentation.Messages;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace PwdiProjectPresentation.Editors
{
    /// <summary>
    /// Interaction logic for FileOperationDialog.xaml
    /// </summary>
    public partial class FileOperationDialog : Window
    {
        public string fileName;

        public FileOperationDialogParams dialogParams;

        public FileOperationDialog()
        {
            // Starts with Cancel as the result, so closing the dialog without pressing a choice
            // button counts as a cancel.
            dialogParams.lastFileOperation = FileOperation.Cancel;
            InitializeComponent();
        }

        public FileOperation formResult { get; set; }
        public bool keepSelection { get; set; }

        private void OverWriteButton_Click(object sender, RoutedEventArgs e)
        {
            dialogParams.lastFileOperation = FileOperation.Overwrite;
            this.Close();
        }

        private void CreateVersionButton_Click(object sender, RoutedEventArgs e)
        {
            dialogParams.lastFileOperation = FileOperation.CreateVersion;
            this.Close();
        }

        private void SkipButton_Click(object sender, RoutedEventArgs e)
        {
            dialogParams.lastFileOperation = FileOperation.Skip;
            this.Close();
        }

        private void CancelButton_Click(object sender, RoutedEventArgs e)
        {
	        MessageBoxResult msgResult = MessageBoxResult.None;
	        // When several files are involved, cancelling stops the whole batch, so a stronger
	        // warning is shown than the plain confirmation used for one file.
	        if (dialogParams.multipleFiles)
	        {
                msgResult = MessageBox.Show(this, LocalizedStrings.FileOperationDialog_CancelWarningMultiple,   LocalizedStrings.FileOperationDialog_CancelWarningTitle, MessageBoxButton.YesNo, MessageBoxImage.Warning);
	        }
	        else
	        {
                msgResult = MessageBox.Show(this, LocalizedStrings.FileOperationDialog_CancelConfirm, LocalizedStrings.FileOperationDialog_CancelWarningTitle, MessageBoxButton.YesNo, MessageBoxImage.Question);
	        }
	        // Only a Yes answer cancels. On No the dialog stays open and the previous choice is
	        // kept.
	        if (msgResult == MessageBoxResult.Yes)
	        {
		        dialogParams.lastFileOperation = FileOperation.Cancel;
		        this.Close();
	        }
        }

        private void OnWindowClosing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // A checked "keep choice" box means the same answer applies to the remaining files, so
            // the dialog will not ask again.
            dialogParams.askAgainIfExists = !KeepChoiseChBox.IsChecked.Value;
            // Clears the cursor override set in OnMouseEnter, so the arrow cursor does not remain
            // after the dialog closes.
            Mouse.OverrideCursor = null;
        }

        private void OnWindowLoaded(object sender, RoutedEventArgs e)
        {
            var handle = (new System.Windows.Interop.WindowInteropHelper(this)).Handle;
            WindowExtensions.HideSysMenu(handle);
            // With a single file, the keep-choice row and the Skip column are collapsed to zero
            // size, so no blank gap is left behind.
            if(!dialogParams.multipleFiles)
            {
                //Doesn't make sense for singleFile
                KeepChoiseChBox.Visibility      = Visibility.Hidden;
                KeepChoiseChBox.Margin          = new Thickness(0, 0, 0, 0);
                OverwriteButton.Margin          = new Thickness(10, 0, 0, 10);
                MainGrid.RowDefinitions[3].IsEnabled  = false;
                MainGrid.RowDefinitions[3].Height     = new GridLength(0);

                //Doesn't make sense if there's only one file to process.
                SkipButton.Visibility = Visibility.Hidden;
                SkipButton.Margin = new Thickness(0, 0, 0, 0);
                MainGrid.ColumnDefinitions[4].Width = new System.Windows.GridLength(0);
            }

            // Both file name controls are capped at the grid width minus 100, for example 400 for
            // a 500-wide grid, leaving room beside them.
            FileNameAccess.MaxWidth = FileNameLabel.MaxWidth = MainGrid.ActualWidth - 100;
            FileNameAccess.Text = fileName;
        }

        private void OnMouseEnter(object sender, System.Windows.Input.MouseEventArgs e)
        {
            // Forces the arrow cursor for the whole application while the mouse is over the
            // dialog.
            Mouse.OverrideCursor = Cursors.Arrow;
        }
    }
}
