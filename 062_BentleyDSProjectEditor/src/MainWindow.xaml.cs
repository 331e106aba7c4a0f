/*
 * Connects the window's controls to one ProjectEditorViewModel. The constructor creates the view
 * model with the data grid and makes it the data context. The two selection handlers then push the
 * tree's selected node and the grid's selected shortcuts into that view model.
 */
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace Bentley.DSProjectEditor
{
    /// <summary>
    /// The editor's main window: the opened projects, the shortcuts of the selected node, the editor's commands
    /// </summary>
    public partial class MainWindow : Window
    {
        public MainWindow()
        {
            InitializeComponent();
            ProjectEditorViewModel = new ProjectEditorViewModel { Datagrid = DataGrid };
            DataContext = ProjectEditorViewModel;
        }

        public ProjectEditorViewModel ProjectEditorViewModel { get; private set; }

        private void ProjectTree_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            ProjectEditorViewModel.SelectedNode = e.NewValue as TreeNodeView;
        }

        private void DataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Rows that are not DatashortcutViewModel are dropped, and a fresh list is assigned on
            // every selection change.
            ProjectEditorViewModel.SelectedDatashorts = DataGrid.SelectedItems.OfType<DatashortcutViewModel>().ToList();
        }
    }
}
