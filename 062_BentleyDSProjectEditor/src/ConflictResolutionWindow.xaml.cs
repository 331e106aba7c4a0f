/*
 * Dialog that lets the user assign data shortcuts to each master entry of a
 * ConflictResolutionViewModel, and accepts only when every master has exactly as many selected
 * shortcuts as references. The OK state is recomputed when the model is set, when a grid cell edit
 * ends and when a list selection changes. Ctrl+click handlers on text blocks either move the main
 * window to a shortcut's project and grid row or start a pw: link.
 */
namespace Bentley.DSProjectEditor
{
    using System.Linq;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;

    using CivilDataShortcut;

    /// <summary>
    /// Interaction logic for ModelIdDuplicationResolveWindow.xaml
    /// </summary>
    public partial class ModelIdDuplicationResolveWindow
    {
        public ModelIdDuplicationResolveWindow()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Returns true only when OK set DialogResult; closing the window any other way leaves it
        /// false or null.
        /// </summary>
        public static bool ShowDialog(ConflictResolutionViewModel model)
        {
            return new ModelIdDuplicationResolveWindow
                       {
                           Owner = Application.Current.MainWindow,
                           ConflictResolutionViewModel = model
                       }.ShowDialog() == true;
        }

        public ConflictResolutionViewModel ConflictResolutionViewModel
        {
            get { return DataContext as ConflictResolutionViewModel; }
            // DataContext must be assigned before the check because the getter reads the model
            // back from it; with no masters All returns true and OK is enabled.
            set
            {
                DataContext = value;
                Ok.IsEnabled = ConflictResolutionViewModel.Masters.All(m => m.SelectedDataShorts.Count == m.RefInfos.Count);
            }
        }

        private void Ok_OnClick(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
            this.Close();
        }

        private void TextBlock_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Requires exactly the Control modifier, so a plain click or Ctrl+Shift does nothing.
            if (Keyboard.Modifiers != ModifierKeys.Control)
            {
                return;
            }

            var textBlock = sender as TextBlock;
            if (textBlock == null)
            {
                return;
            }

            var ds = textBlock.Tag as DataShortcut;
            if (ds == null)
            {
                return;
            }

            // Selects the opened project owning the shortcut, then, if the shortcut is in the main
            // window's list, selects and scrolls to its row; SelectedNode becomes null when no
            // opened project matches.
            var mw = ((MainWindow)Application.Current.MainWindow).ProjectEditorViewModel;
            mw.SelectedNode = mw.OpenedProjects.FirstOrDefault(p => p.ProjectModel.Project == ds.Project);

            var datashortcutViewModel = mw.DatashortcutList.FirstOrDefault(dsvm => dsvm.DataShortcut == ds);
            if (datashortcutViewModel != null)
            {
                ((MainWindow)Application.Current.MainWindow).DataGrid.SelectedItem = datashortcutViewModel;
                ((MainWindow)Application.Current.MainWindow).DataGrid.ScrollIntoView(datashortcutViewModel);
            }

            if (mw.SelectedNode != null)
            {
                mw.SelectedNode.IsPopupOpened = false;
            }
        }

        private void tblink_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (Keyboard.Modifiers != ModifierKeys.Control)
            {
                return;
            }

            var tb = sender as TextBlock;
            if (tb == null)
            {
                return;
            }

            // The text block's own text is checked before its Tag; a link is started only when one
            // of them begins with pw:.
            if (tb.Text.StartsWith("pw:"))
            {
                System.Diagnostics.Process.Start(tb.Text);
            }
            else if (tb.Tag != null && tb.Tag.ToString().StartsWith("pw:"))
            {
                System.Diagnostics.Process.Start(tb.Tag.ToString());
            }
        }

        private void DataGrid_OnCellEditEnding(object sender, DataGridCellEditEndingEventArgs e)
        {
            Ok.IsEnabled = ConflictResolutionViewModel.Masters.All(m => m.SelectedDataShorts.Count == m.RefInfos.Count);
        }

        private void List_OnSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            var listview = sender as ListView;
            if (listview == null)
            {
                return;
            }

            var masterDrawingViewItem = listview.Tag as MasterDrawingViewItem;
            if (masterDrawingViewItem == null)
            {
                return;
            }

            // Replaces the list instead of editing it so the setter raises its change
            // notification; the list's Tag must carry the master it belongs to.
            masterDrawingViewItem.SelectedDataShorts = listview.SelectedItems.Cast<DatashortcutViewModel>().ToList();
            Ok.IsEnabled = ConflictResolutionViewModel.Masters.All(m => m.SelectedDataShorts.Count == m.RefInfos.Count);
        }
    }
}
