using System.Diagnostics.CodeAnalysis;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using ProjectWise.Integrations.Common.Utils;
using PwdiProject;
using PwdiProjectPresentation.NodeViewModels;
using PwdiProjectPresentation.ProjectPresentation;
using PwdiProjectPresentation.ProjectShare;

namespace PwdiProjectPresentation.Browsers
{
    /// <summary>
    /// Interaction logic for ProjectShareBrowser.xaml
    /// </summary>
    public partial class ProjectShareBrowser : Window
    {
        public ProjectShareBrowser()
        {
            var interopHelper = new WindowInteropHelper(this);
            interopHelper.Owner = ProjectBrowserViewModel.MainWindow; // Использует окно, переданное из ProjectBrowserViewModel

            InitializeComponent();
            SourceInitialized += (x, y) => this.HideMinimizeAndMaximizeButtons();
        }

        /// <summary>
        /// Property ProjectShareVM - sets or gets ViewModel for the ProjectShareBrowser
        /// </summary>
        public ProjectShareVM ProjectShareVM
        {
            get => DataContext as ProjectShareVM;
            set => DataContext = value;
        }

        /// <summary>
        /// Handles Selection Changed event of TreeView to Vm SelectedNode
        /// </summary>
        /// <param name="sender">Sender object</param>
        /// <param name="e">Event arguments</param>
        private void TreeView_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            ProjectShareVM.SelectedNode = ((TreeView)sender).SelectedItem as ProjectShareNodeVM;
        }

        /// <summary>
        /// Event handler for Ok button click
        /// </summary>
        /// <param name="sender">Event sender</param>
        /// <param name="e">Event arguments</param>
        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
            SelectedItem = ProjectShareVM.SelectedNode.Object as ProjectShareObject; ;
            Close();
        }

        /// <summary>
        /// Event handler for Cancel button click
        /// </summary>
        /// <param name="sender">Event sender</param>
        /// <param name="e">Event arguments</param>
        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        /// <summary>
        /// Property SelectedItem - sets or gets selected ProjectShareObject
        /// </summary>
        public ProjectShareObject SelectedItem { get; set; }

        /// <summary>
        /// Event handler for content double clicks
        /// </summary>
        /// <param name="sender">Event sender</param>
        /// <param name="e">Event arguments</param>
        private void TreeView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            if (ProjectShareVM.SelectedNode != null && ProjectShareVM.SelectedNode.IsSelectable) Ok_Click(sender, null);
        }

        private void TreeView_Expanded(object sender, RoutedEventArgs e)
        {
            var treeViewItem = e.OriginalSource as TreeViewItem;
            if (treeViewItem != null)
            {
                var dataContextObject = treeViewItem.DataContext as BaseTreeNodeVm;
                if (dataContextObject != null)
                {
                    dataContextObject.IsExpanded = true;
                }
            }
        }
    }
}
