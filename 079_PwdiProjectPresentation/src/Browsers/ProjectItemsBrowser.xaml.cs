using System.Diagnostics.CodeAnalysis;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using ProjectWise.Integrations.Common.Utils;
using PwdiProject;
using PwdiProjectPresentation.NodeViewModels;
using PwdiProjectPresentation.ProjectPresentation;

namespace PwdiProjectPresentation.Browsers
{
    /// <summary>
    /// Interaction logic for ProjectItemsBrowser.xaml
    /// </summary>
    public partial class ProjectItemsBrowser : Window
    {
        public ProjectItemsBrowser()
        {
            var interopHelper = new WindowInteropHelper(this);
            interopHelper.Owner = ProjectBrowserViewModel.MainWindow; // Использует окно, переданное из ProjectBrowserViewModel

            InitializeComponent();
            SourceInitialized += (x, y) => this.HideMinimizeAndMaximizeButtons();
        }

        /// <summary>
        /// Property BrowserVm - sets or gets ViewModel for the ProjectItemBrowser
        /// </summary>
        public BrowserVm BrowserVm
        {
            get => DataContext as BrowserVm;
            set => DataContext = value;
        }

        public bool IsFromDisk { get; private set; }

        /// <summary>
        /// Property SelectedItem - sets or gets selected NamedObject
        /// </summary>
        public NamedObject SelectedItem { get; set; }

        /// <summary>
        /// Handles Selection Changed event of TreeView to Vm SelectedNode
        /// </summary>
        /// <param name="sender">Sender object</param>
        /// <param name="e">Event arguments</param>
        private void TreeView_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            BrowserVm.SelectedNode = ((TreeView)sender).SelectedItem as BrowserNodeVm;
        }

        /// <summary>
        /// Event handler for Ok button click
        /// </summary>
        /// <param name="sender">Event sender</param>
        /// <param name="e">Event arguments</param>
        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
            SelectedItem = BrowserVm.SelectedNode.Object;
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
        /// Event handler for FromDisk button click
        /// </summary>
        /// <param name="sender">Event sender</param>
        /// <param name="e">Event arguments</param>
        private void FromDisk_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
            IsFromDisk = true;
            Close();
        }

        /// <summary>
        /// Event handler for content double clicks
        /// </summary>
        /// <param name="sender">Event sender</param>
        /// <param name="e">Event arguments</param>
        private void TreeView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            if (BrowserVm.SelectedNode != null && BrowserVm.SelectedNode.IsSelectable)
                Ok_Click(sender, null);           
        }
    }
}
