/*
 * Edits a project folder in a dialog whose DataContext is a FolderEditorViewModel, which the
 * caller supplies through the FolderEditorViewModel property. For external-content folders, OK
 * first rejects a mapped local path that is not rooted or that another folder of the project
 * already binds. Only after that does it mark the dialog accepted and tell the view model to apply
 * its changes. A popup tree of parameters lets the user insert parameter expressions into the
 * naming rule at the cursor, by double-click or Enter.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using PwdiProject;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.Parameters;
using PwdiProjectPresentation.ProjectPresentation;
using ProjectWise.Integrations.Common.Utils;

namespace PwdiProjectPresentation.Editors
{
    /// <summary>
    /// Interaction logic for FolderEditorWindow.xaml
    /// </summary>
    public partial class FolderEditorWindow : Window
    {
        public FolderEditorWindow()
        {
            var helper = new System.Windows.Interop.WindowInteropHelper(this)
            {
                Owner = PwdiProjectPresentation.ProjectPresentation.ProjectBrowserViewModel.MainWindow
            };

            InitializeComponent();
            new WindowLocationHolder(this, "FolderEditor", false);            
            this.Loaded += (sender, e) => this.MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));            
            this.SourceInitialized += (x, y) => this.HideMinimizeAndMaximizeButtons();
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {            
            if (FolderEditorViewModel.Role == FolderRole.ExternalContent)
            {
                // check if bound local path is a rooted path
                if (FolderEditorViewModel.CanChangeLocalCacheFolder && FolderEditorViewModel.UsesMappedLocalFolder)
                {
                    string bindPath = FolderEditorViewModel.MappedLocalFolder;
                    // A null path passes this check. A relative one such as Data\Files is refused,
                    // and the dialog stays open.
                    if (bindPath != null && !Path.IsPathRooted(bindPath))
                    {
                        Ump.Provider.MsgBox(string.Format(LocalizedStrings.IncorrectPathasBinding, bindPath),
                            LocalizedStrings.FolderEditorWindow_Ok_Click_Folder_Editor, MessageBoxButton.OK, MessageBoxImage.Hand);
                        return;
                    }
                }

                // Check for duplicates in project, only when External content and mapped to a repository folder
                if (FolderEditorViewModel.Folder.MappedRepositoryFolder != null && !string.IsNullOrEmpty(FolderEditorViewModel.Folder.MappedLocalFolder))
                {
                    // This check reads the Folder object's stored MappedRepositoryFolder and
                    // MappedLocalFolder, not the view model's MappedLocalFolder used above. Paths
                    // are made absolute with GetFullPath and trailing separators are trimmed, so
                    // C:\Data\ and C:\Data compare alike.
                    var mappedLocal = Path.GetFullPath(FolderEditorViewModel.Folder.MappedLocalFolder).TrimEnd(Path.DirectorySeparatorChar);

                    // The comparison ignores case, so c:\data matches C:\Data. The Id test stops
                    // the edited folder from counting as a duplicate of itself.
                    if (FolderEditorViewModel.Project.Folders.Where(l =>
                        !string.IsNullOrEmpty(l.MappedLocalFolder) &&
                        mappedLocal.Equals(
                            Path.GetFullPath(l.MappedLocalFolder).TrimEnd(Path.DirectorySeparatorChar),
                            StringComparison.OrdinalIgnoreCase)).Any(f => f.Id != FolderEditorViewModel.Folder.Id))
                    {                    
                        Ump.Provider.MsgBox(LocalizedStrings.ProjectContainsExternalContentSameBind,
                        LocalizedStrings.FolderEditorWindow_Ok_Click_Folder_Editor , MessageBoxButton.OK, MessageBoxImage.Hand);
                        return;
                    }
                }
            }

            // Reached only when validation passed or the role is not external content.
            // ApplyChangesToObject is called only on this path; Cancel never calls it.
            DialogResult = true;
            FolderEditorViewModel.ApplyChangesToObject();
            Close();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        /// <summary>
        /// Thin wrapper over DataContext. The getter returns null if DataContext holds anything
        /// else, and the handlers above assume it has been set.
        /// </summary>
        public FolderEditorViewModel FolderEditorViewModel
        {
            get { return DataContext as FolderEditorViewModel; }
            set { DataContext = value; }
        }

        private void TreeView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            ParameterNodeVm m = tvParameters.SelectedItem as ParameterNodeVm;
            if (m != null)
            {
                // A null rule becomes empty so that Insert has a string to work on.
                if (FolderEditorViewModel.NamingRule == null)
                {
                    FolderEditorViewModel.NamingRule = "";
                }

                // Inserts at the text box's caret, then puts the caret right after the inserted
                // expression. For example, rule AB, caret 1 and expression $x$ give A$x$B with the
                // caret at 4. This relies on tbNaming showing the naming rule, so that the caret
                // index lies within its length.
                int caret = tbNaming.CaretIndex;
                FolderEditorViewModel.NamingRule = FolderEditorViewModel.NamingRule.Insert(tbNaming.CaretIndex, m.Expression);
                tbNaming.CaretIndex = caret + m.Expression.Length;

                // Closes the parameter popup and returns focus to the naming box so typing can
                // continue.
                FolderEditorViewModel.IsPopupOpened = false;
                tbNaming.Focus();
            }
        }

        private void popupProperties_Opened(object sender, EventArgs e)
        {
            // Moves keyboard focus into the tree as soon as the popup opens, so arrow keys and
            // Enter act on it.
            Keyboard.Focus(tvParameters);
        }

        private void tvParameters_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Escape closes the popup and hands focus to dgDropdown. Enter inserts the selected
            // parameter as a double-click would; the null event args do no harm because that
            // handler never reads them.
            if (e.Key == Key.Escape)
            {
                popupProperties.IsOpen = false;
                e.Handled = true;
                Keyboard.Focus(dgDropdown);
            }
            if (e.Key == Key.Return)
            {
                this.TreeView_MouseDoubleClick(this, null);
                e.Handled = true;
            }
        }
    }
}
