using System;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Shapes;
using Path = System.IO.Path;
using PwdiProject;
using PwdiProjectPresentation.Parameters;
using PwdiProjectPresentation.ProjectPresentation;
using PwdiProjectPresentation.Messages.Ump;

namespace PwdiProjectPresentation.Editors
{
    /// <summary>
    /// Interaction logic for FolderEditorWindow.xaml
    /// </summary>
    public partial class FolderEditorWindow
    {
        /// <summary>
        /// Creates a new instance of the <see cref="FolderEditorWindow"/> class.
        /// </summary>
        public FolderEditorWindow()
        {
            new WindowInteropHelper(this) {Owner = ProjectBrowserViewModel.MainWindow.Handle};
            InitializeComponent();
            new WindowLocationHolder(this, "FolderEditor", false);

            this.Loaded += (sender, e) => MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
            this.SourceInitialized += (x, y) => this.HideMinimizeAndMaximizeButtons();
        }

        /// <summary>
        /// Validates the local folder binding of an external content folder before accepting the changes.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            if (FolderEditorViewModel.Role == FolderRole.ExternalContentRoot)    //External folder
            {
                // Check that entered external content binding is an absolute path
                if (
                    FolderEditorViewModel.CanChangeLocalCacheFolder              //User has permissions to change it
                    && FolderEditorViewModel.UsesMappedLocalFolder                  //Don't use external. Use mapped path.
                    )
                {
                    if (FolderEditorViewModel.MappedLocalFolder != null && !Path.IsPathRooted(FolderEditorViewModel.MappedLocalFolder))
                    {
                        //Display warning that path is not absolute
                        string msg = string.Format(LocalizedStrings.IncorrectPathasBinding, FolderEditorViewModel.MappedLocalFolder);
                        Ump.Provider.MsgBox(msg, LocalizedStrings.FolderEditorWindow_Ok_Click_Folder_Editor,
                            MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }
                }

                if (FolderEditorViewModel.Folder.MappedRepositoryFolder != null && !String.IsNullOrEmpty(FolderEditorViewModel.Folder.MappedLocalFolder))
                {
                    string mappedLocal = Path.GetFullPath(FolderEditorViewModel.Folder.MappedLocalFolder).TrimEnd(Path.DirectorySeparatorChar);
                    var res = FolderEditorViewModel.Project.Folders.Where(
                        l => !String.IsNullOrEmpty(l.MappedLocalFolder) && mappedLocal.Equals(Path.GetFullPath(l.MappedLocalFolder).TrimEnd(Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase))
                        .Any(f => f.Id != FolderEditorViewModel.Folder.Id);
                    if (res)
                    {
                        //found another folder mapped to the same local folder as ours, warn and keep the editor open
                        Ump.Provider.MsgBox(LocalizedStrings.ProjectContainsExternalContentSameBind, LocalizedStrings.FolderEditorWindow_Ok_Click_Folder_Editor, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }
                }
            }

            // Everything is fine
            DialogResult = true;
            FolderEditorViewModel.ApplyChangesToObject();
            Close();
        }

        /// <summary>
        /// Closes window if Cancel button is clicked.
        /// </summary>
        /// <param name="sender">Not used.</param>
        /// <param name="e">Not used.</param>
        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        /// <summary>
        /// Gets or sets the associated <see cref="FolderEditorViewModel"/> instance.
        /// </summary>
        public FolderEditorViewModel FolderEditorViewModel
        {
            get { return DataContext as FolderEditorViewModel; }
            set { DataContext = value; }
        }
        
        /// <summary>
        /// Handles treeview mouse double clicks.
        /// Inserts the selected parameter into the naming rule at the caret position.
        /// </summary>
        /// <param name="sender">Not used.</param>
        /// <param name="e">Not used.</param>
        
        private void TreeView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            ParameterNodeVm selectedParam = tvParameters.SelectedItem as ParameterNodeVm;
            if (selectedParam != null)
            {
                if (FolderEditorViewModel.NamingRule == null)
                {
                    FolderEditorViewModel.NamingRule = "";
                }

                int originalCaret = tbNaming.CaretIndex;
                FolderEditorViewModel.NamingRule = FolderEditorViewModel.NamingRule.Insert(tbNaming.CaretIndex, selectedParam.Expression);

                tbNaming.CaretIndex = originalCaret + selectedParam.Expression.Length;
                FolderEditorViewModel.IsPopupOpened = false;
                tbNaming.Focus();
            }
        }


        #region Popup floating navigation


        private void popupProperties_Opened(object sender, EventArgs e)
        {
            Keyboard.Focus(tvParameters);
        }

        private void tvParameters_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            //If Escape is pressed the popup should close and focus should return to
            //dgDropdown
            if (e.Key == Key.Escape)
            {
                popupProperties.IsOpen = false;
                e.Handled = true;

                Keyboard.Focus(dgDropdown);
            }

            //Return key also adds parameter
            if (e.Key == Key.Return)
            {
                TreeView_MouseDoubleClick(this, null);
                e.Handled = true;
            }
        }
        #endregion
    }
}
