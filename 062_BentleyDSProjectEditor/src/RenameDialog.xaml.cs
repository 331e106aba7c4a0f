/*
 * Hosts a RenameDialogViewModel as its DataContext. ShowDialog builds that model for the given
 * editor with name search enabled, shows the window modally over the main window, and disposes the
 * model after it closes so the found-shortcut mark is cleared.
 */
namespace Bentley.DSProjectEditor
{
    using System.Windows;
    /// <summary>
    /// Interaction logic for RenameDialog.xaml
    /// </summary>
    public partial class RenameDialog : Window
    {
        public RenameDialog()
        {
            this.InitializeComponent();
        }

        public RenameDialogViewModel RenameDialogViewModel
        {
            get { return this.DataContext as RenameDialogViewModel; }
            set { this.DataContext = value; }
        }

        public static void ShowDialog(ProjectEditorViewModel projectEditorViewModel)
        {
            RenameDialog renameDialog = new RenameDialog { Owner = Application.Current.MainWindow };
            using (RenameDialogViewModel renameDialogViewModel = new RenameDialogViewModel{ProjectEditorViewModel = projectEditorViewModel, InNames = true})
            {
                renameDialog.RenameDialogViewModel = renameDialogViewModel;
                renameDialog.ShowDialog();
            }
        }
    }
}
