/*
 * Asks the user what to do with a file that already exists: overwrite it, create a version, skip
 * it, or cancel. Each button stores its choice in dialogParams.lastFileOperation and closes the
 * window. On closing, the keep-choice check box is folded into dialogParams.askAgainIfExists. The
 * caller sets fileName, dialogParams and ShowCreateVersion before showing the window, because the
 * Loaded handler reads them to hide buttons and fill in the file name. The caller then reads
 * dialogParams back after the window closes.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;
using ProjectWise.Integrations.Common.Utils;
using PwdiProjectPresentation.Messages;

namespace PwdiProjectPresentation.Editors
{
    /// <summary>
    /// Carries both the dialog's inputs and its outputs. Because it is a struct, the caller must
    /// read the dialog's own dialogParams field after closing to see the results, not a copy it
    /// kept earlier.
    /// </summary>
    public struct FileOperationDialogParams
    {
        public FileOperation    lastFileOperation;
        public bool             multipleFiles;
        public bool             askAgainIfExists;

        public FileOperationDialogParams(FileOperation lastFileOperation, bool multipleFiles, bool askAgainIfExists)
        {
            this.lastFileOperation      = lastFileOperation;
            this.multipleFiles          = multipleFiles;
            this.askAgainIfExists       = askAgainIfExists;
        }
    }
    /// <summary>
    /// Interaction logic for FileOperationDialog.xaml
    /// </summary>
    public partial class FileOperationDialog : Window
    {
        public string fileName;
        public FileOperationDialogParams                dialogParams;

        public FileOperation                          formResult { get; set; }
        public bool                                     keepSelection { get; set; }

        public bool                                     ShowCreateVersion { get; set; }

        public FileOperationDialog()
        {
            // Cancel is the outcome kept if the window closes without a button choosing another. A
            // caller that assigns dialogParams afterwards replaces this value.
            dialogParams.lastFileOperation = FileOperation.Cancel;
            ShowCreateVersion              = true;
            InitializeComponent();
        }
        
        private void OverWriteButton_Click(object sender, RoutedEventArgs e)
        {            
            dialogParams.lastFileOperation = FileOperation.Overwrite;
            Close();
        }

        private void CreateVersionButton_Click(object sender, RoutedEventArgs e)
        {            
            dialogParams.lastFileOperation = FileOperation.CreateVersion;
            Close();
        }

        private void SkipButton_Click(object sender, RoutedEventArgs e)
        {            
            dialogParams.lastFileOperation = FileOperation.Skip;
            Close();
        }

        /// <summary>
        /// Cancel asks for confirmation first, with a stronger warning when several files are being
        /// processed. Answering No leaves the dialog open and the stored operation unchanged.
        /// </summary>
        private void CancelButton_Click(object sender, RoutedEventArgs e)
        {
            MessageBoxResult res;

            if (dialogParams.multipleFiles)
            {
                res = Ump.Provider.MsgBox(this, LocalizedStrings.FileOperationDialog_CancelWarningMultiple,
                    LocalizedStrings.FileOperationDialog_CancelWarningTitle, MessageBoxButton.YesNo,
                    MessageBoxImage.Exclamation);
            }
            else
            {
                res = Ump.Provider.MsgBox(this, LocalizedStrings.FileOperationDialog_CancelConfirm,
                    LocalizedStrings.FileOperationDialog_CancelWarningTitle, MessageBoxButton.YesNo,
                    MessageBoxImage.Question);
            }

            if (res == MessageBoxResult.Yes)
            {                    
                dialogParams.lastFileOperation = FileOperation.Cancel;                
                Close();
            }
        }

        private void OnWindowClosing(object sender, CancelEventArgs e)
        {            
            // A ticked check box means the choice should be reused, so askAgainIfExists becomes
            // false. This runs on every close, whichever button closed the window.
            dialogParams.askAgainIfExists = !KeepChoiseChBox.IsChecked.Value;
            // Clears the arrow cursor forced by OnMouseEnter, so the application-wide cursor
            // override no longer applies after the dialog closes.
            Mouse.OverrideCursor = null;
        }
        private void OnWindowLoaded(object sender, RoutedEventArgs e)
        {
            new WindowInteropHelper(this).Handle.HideSysMenu();            
            // With a single file, keeping the choice and skipping do not apply. The check box is
            // hidden but keeps its place, now with no margin. Each collapsed button removes one
            // grid column, so the remaining buttons fill the row.
            if (!dialogParams.multipleFiles)
            {
                KeepChoiseChBox.Visibility = Visibility.Hidden;
                KeepChoiseChBox.Margin = new Thickness(0,0,0,0);
                SkipButton.Visibility = Visibility.Collapsed;
                ButtonsGrid.Columns--;
            }

            if (!ShowCreateVersion)
            {
                CreateVersionButton.Visibility = Visibility.Collapsed;
                ButtonsGrid.Columns--;
            }

            // Caps the file name width at the grid width less 100, so a 500-wide grid gives 400.
            // It is read here because ActualWidth is known only after layout.
            FileNameAccess.MaxWidth = FileNameLabel.MaxWidth = MainGrid.ActualWidth - 100;
            FileNameAccess.Text = fileName;
        }
        private void OnMouseEnter(object sender, MouseEventArgs e)
        {
            // Forces an arrow cursor while the pointer is over the dialog, overriding any cursor
            // set for the whole application.
            Mouse.OverrideCursor = Cursors.Arrow;
        }
    }
}
