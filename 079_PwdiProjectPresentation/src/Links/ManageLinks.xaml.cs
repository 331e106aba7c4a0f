/*
 * Code-behind for a dialog that edits link versions. It parents itself to the project browser's
 * main window and keeps the grid's two columns sized on each layout update. It opens each combo
 * box's dropdown as it loads. It also copies the grid's multi-selection into the ManageLinksVm
 * held as DataContext, then re-queries that view model's reset and switch-to-active commands.
 */
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using ProjectWise.Integrations.Common.Utils;
using PwdiProject;

namespace PwdiProjectPresentation.Links
{
    /// <summary>
    ///     Interaction logic for ManageLinks.xaml
    /// </summary>
    public partial class ManageLinks: Window
    {
        private DataGridColumnResizer _ColumnResizer;

        public ManageLinks()
        {
            // The owner is set as a native handle through WindowInteropHelper, which keeps this
            // dialog tied to and above the main window.
            var wndHelper = new System.Windows.Interop.WindowInteropHelper(this);
            wndHelper.Owner = PwdiProjectPresentation.ProjectPresentation.ProjectBrowserViewModel.MainWindow;
            InitializeComponent();
            Loaded += (sender, e) =>
                          {
                              // Once the window is shown, keyboard focus moves to its first
                              // focusable element.
                              MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
                          };
            // Altering the window chrome needs the native handle, which exists from
            // SourceInitialized on.
            SourceInitialized += (x, y) => { this.HideMinimizeAndMaximizeButtons(); };
        }

        private DataGridColumnResizer ColumnResizer
        {
            // The resizer is created lazily on first use, after InitializeComponent has assigned
            // grid.
            get { return _ColumnResizer = _ColumnResizer ?? new DataGridColumnResizer(grid); }
        }

        private void LayoutUpdate(object sender, System.EventArgs e)
        {
            ColumnResizer.TwoColumnResize();
        }

        private void ComboBox_Loaded(object sender, RoutedEventArgs e)
        {
            var comboBox = (ComboBox)sender;

            // The dropdown opens as soon as the combo box loads, so the version choices appear
            // without a further click.
            comboBox.IsDropDownOpen = true;
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            // Setting DialogResult makes ShowDialog return true; Cancel leaves it unset, so
            // ShowDialog returns false.
            DialogResult = true;
            Close();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        public ManageLinksVm ManageLinksVm
        {
            // Returns null when the DataContext is anything other than a ManageLinksVm.
            get { return DataContext as ManageLinksVm; }
            set { DataContext = value; }
        }

        private void grid_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // The whole current selection is copied on each change, and the command checks read
            // it, so they are re-queried right after.
            this.ManageLinksVm.SelectedLinkVersions = grid.SelectedItems.Cast<LinkSetVm>().ToList();
            this.ManageLinksVm.ResetChangesCmd.RaiseCanExecuteChanged();
            this.ManageLinksVm.SwitchToActiveCmd.RaiseCanExecuteChanged();

        }
    }
}
