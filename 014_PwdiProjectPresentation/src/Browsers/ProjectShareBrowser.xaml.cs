/*
 * Code-behind for a modal dialog that picks an object from the project share tree. The window is
 * owned by the main application window. Tree selection changes are pushed into the ProjectShareVM
 * held as DataContext. OK, or a double-click on a selectable node, stores the chosen object in
 * SelectedItem and closes.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using PwdiProjectPresentation.NodeViewModels;
using PwdiProjectPresentation.ProjectPresentation;
using PwdiProjectPresentation.ProjectShare;
using DataProject = PwdiProject.Project;

namespace PwdiProjectPresentation.Browsers
{
    public partial class ProjectShareBrowser
    {
        public ProjectShareBrowser()
        {
            // The owner handle is assigned through the interop helper before InitializeComponent,
            // using the main window handle kept by ProjectBrowserViewModel.
            var wnd = new System.Windows.Interop.WindowInteropHelper(this);
            wnd.Owner = ProjectBrowserViewModel.MainWindow;

            InitializeComponent();

            SourceInitialized += (x, y) => this.HideMinimizeAndMaximizeButtons();
        }

        public ProjectShareVM ProjectShareVM { get { return DataContext as ProjectShareVM; } set { DataContext = value; } }

        private void TreeView_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            (DataContext as ProjectShareVM).SelectedNode = ((TreeView) sender).SelectedItem as ProjectShareNodeVM;
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
            // SelectedItem stays null when the selected node's object is not a ProjectShareObject.
            SelectedItem = ProjectShareVM.SelectedNode.Object as ProjectShareObject;
            Close();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        public ProjectShareObject SelectedItem { get; set; }

        private void TreeView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            if(ProjectShareVM.SelectedNode != null && ProjectShareVM.SelectedNode.IsSelectable)
                Ok_Click(sender, null);
        }

        private void TreeView_Expanded(object sender, System.Windows.RoutedEventArgs e)
        {
            // Pushing IsExpanded into the node's view model lets folder nodes react to expansion,
            // since their IsExpanded setter may reload content.
            var item = e.OriginalSource as TreeViewItem;
            if (item != null)
            {
                var data = item.DataContext as BaseTreeNodeVm;
                if (data != null)
                    data.IsExpanded = true;
            }
        }
    }
}
