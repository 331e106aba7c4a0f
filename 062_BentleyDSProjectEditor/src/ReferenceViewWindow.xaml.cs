/*
 * Code-behind for a window that lists data-shortcut relations from a
 * DatashortcutRelationsViewModel, which becomes the window's DataContext. The grid's default
 * collection view carries grouping, sorting and filtering. Three grouping handlers rebuild that
 * view by master, source or data-shortcut name, and Window_Loaded starts with grouping by master.
 * Selection is mirrored both ways between the grid and the model, with a flag stopping either side
 * from echoing the other. Clicking a link text opens a "pw:" address, and clicking a data-shortcut
 * cell selects that shortcut in the main window's grid.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Diagnostics;
using System.Linq;
using System.Windows.Data;
using System.ComponentModel;

namespace Bentley.DSProjectEditor
{
    /// <summary>
    /// Interaction logic for ReferenceViewWindow.xaml
    /// </summary>
    public partial class ReferenceViewWindow : Window
    {
        /// <summary>
        /// Default view over the model's Items; refreshing it re-applies the filter set by the
        /// grouping handlers.
        /// </summary>
        private ICollectionView _dataGridCollection;
        /// <summary>
        /// True while the model's selection is being copied into the grid, so the grid's resulting
        /// SelectionChanged is not written back to the model.
        /// </summary>
        private bool _gridSelectionByModelInProgress;

        /// <summary>
        /// The model is stored as the DataContext first, because the property used on the next
        /// lines reads it back from there. The model also gets a reference to the grid, is switched
        /// to partner mode, and has its filter and selection events wired to this window.
        /// </summary>
        public ReferenceViewWindow(DatashortcutRelationsViewModel model)
            : base()
        {
            InitializeComponent();
            DatashortcutRelationsViewModel = model;
            DatashortcutRelationsViewModel.Datagrid = DataGrid;
            DatashortcutRelationsViewModel.IsPartnerMode = true;
            DataGrid.ItemsSource = DatashortcutRelationsViewModel.Items;
            _dataGridCollection = CollectionViewSource.GetDefaultView(DatashortcutRelationsViewModel.Items);
            DatashortcutRelationsViewModel.RequestUpdateFilter += new EventHandler(DatashortcutRelationsViewModel_RequestUpdateFilter);
            DatashortcutRelationsViewModel.SelectionChanged += new EventHandler(DatashortcutRelationsViewModel_SelectionChanged);
        }

        /// <summary>
        /// Copies the model's selection into the grid. The guard also turns a nested raise of this
        /// event during the copy into a no-op.
        /// </summary>
        private void DatashortcutRelationsViewModel_SelectionChanged(object sender, EventArgs e)
        {
            if (_gridSelectionByModelInProgress) return;
            _gridSelectionByModelInProgress = true;
            DataGrid.SetSelectedItems(DatashortcutRelationsViewModel.Selection);
            _gridSelectionByModelInProgress = false;
        }

        /// <summary>
        /// Re-runs the view's filter over the items when the model requests it.
        /// </summary>
        private void DatashortcutRelationsViewModel_RequestUpdateFilter(object sender, EventArgs e)
        {
            if (_dataGridCollection != null)
            {
                _dataGridCollection.Refresh();
            }
        }

        /// <summary>
        /// Kept in DataContext rather than a field; it returns null if the DataContext is replaced
        /// by an object of another type.
        /// </summary>
        DatashortcutRelationsViewModel DatashortcutRelationsViewModel
        {
            get { return DataContext as DatashortcutRelationsViewModel; }
            set { DataContext = value; }
        }

        /// <summary>
        /// Pushes the grid's selection to the model as a new list. Every selected item must be a
        /// RelationViewItem, or Cast throws.
        /// </summary>
        private void DataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (_gridSelectionByModelInProgress) return;
            this.DatashortcutRelationsViewModel.Selection = DataGrid.SelectedItems.Cast<RelationViewItem>().ToList();
        }

        private void DataGrid_BeginningEdit(object sender, DataGridBeginningEditEventArgs e)
        {
        }

        /// <summary>
        /// The text is checked before the Tag, so a "pw:" text wins over the Tag; any other value
        /// does nothing.
        /// </summary>
        private void tblink_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            var tb = sender as TextBlock;
            if (tb == null)
                return;

            // Если tb.Text содержит ссылку на документ
            if (tb.Text.StartsWith("pw:"))
            {
                // Открываем документ с помощью приложения для соответствующего типа документа
                Process.Start(tb.Text);
                return;
            }

            // если в tag содержится ссылка на документ
            if (tb.Tag != null && tb.Tag.ToString().StartsWith("pw:"))
            {
                Process.Start(tb.Tag.ToString());
                return;
            }
        }

        /// <summary>
        /// Navigates from a relation to its data shortcut in the main window; the TextBlock's Tag
        /// must hold the DataShortcut.
        /// </summary>
        private void TextBlock_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            var tb = sender as TextBlock;
            if (tb == null)
                return;

            var ds = tb.Tag as CivilDataShortcut.DataShortcut;
            if (ds == null)
                return;

            var pevm = ((MainWindow)Application.Current.MainWindow).ProjectEditorViewModel;
            // Selects the opened project that owns the shortcut; when none matches, FirstOrDefault
            // yields null and clears the selection.
            pevm.SelectedNode = pevm.OpenedProjects.FirstOrDefault(p => p.ProjectModel.Project == ds.Project);
            // Finds the shortcut's row by reference in the main window's list and, if found,
            // selects it and scrolls it into view.
            var dsvm = pevm.DatashortcutList.FirstOrDefault(dsvm1 => dsvm1.DataShortcut == ds);
            if (dsvm != null)
            {
                ((MainWindow)Application.Current.MainWindow).DataGrid.SelectedItem = dsvm;
                ((MainWindow)Application.Current.MainWindow).DataGrid.ScrollIntoView(dsvm);
            }
            // The project node's popup is closed only when a matching project was found.
            if (pevm.SelectedNode != null)
            {
                pevm.SelectedNode.IsPopupOpened = false;
            }
        }

        /// <summary>
        /// Checks byMaster and ByMasterTlb and unchecks the other options. It then groups and sorts
        /// rows by master moniker, hides the master column that the group header already shows, and
        /// records the grouping on the model. Grouping is applied only when the view supports it,
        /// but the filter is always set and the view is re-bound to the grid.
        /// </summary>
        private void byMaster_Click(object sender, RoutedEventArgs e)
        {
            byMaster.IsChecked = true;
            bySource.IsChecked = false;
            byDataShortcut.IsChecked = false;
            ByMasterTlb.IsChecked = true;

            if (_dataGridCollection != null && _dataGridCollection.CanGroup)
            {
                _dataGridCollection.GroupDescriptions.Clear();
                _dataGridCollection.GroupDescriptions.Add(new PropertyGroupDescription("MasterMoniker"));

                _dataGridCollection.SortDescriptions.Clear();
                _dataGridCollection.SortDescriptions.Add(new SortDescription("MasterMoniker", ListSortDirection.Ascending));
            }
            if (_dataGridCollection != null)
            {
                _dataGridCollection.Filter = DatashortcutRelationsViewModel.FilterItem;
            }
            DataGrid.ItemsSource = _dataGridCollection;


            columnMaster.Visibility = Visibility.Collapsed;
            columnShortcut.Visibility = Visibility.Visible;
            columnSource.Visibility = Visibility.Visible;

            DatashortcutRelationsViewModel.Grouping = Grouping.ByMaster;
        }

        /// <summary>
        /// Same steps as byMaster_Click, keyed on SourceMoniker and hiding the source column.
        /// </summary>
        private void bySource_Click(object sender, RoutedEventArgs e)
        {
            byMaster.IsChecked = false;
            bySource.IsChecked = true;
            byDataShortcut.IsChecked = false;
            BySourceTlb.IsChecked = true;

            if (_dataGridCollection != null && _dataGridCollection.CanGroup)
            {
                _dataGridCollection.GroupDescriptions.Clear();
                _dataGridCollection.GroupDescriptions.Add(new PropertyGroupDescription("SourceMoniker"));

                _dataGridCollection.SortDescriptions.Clear();
                _dataGridCollection.SortDescriptions.Add(new SortDescription("SourceMoniker", ListSortDirection.Ascending));
            }

            if (_dataGridCollection != null)
            {
                _dataGridCollection.Filter = DatashortcutRelationsViewModel.FilterItem;
            }
            DataGrid.ItemsSource = _dataGridCollection;

            columnMaster.Visibility = Visibility.Visible;
            columnShortcut.Visibility = Visibility.Visible;
            columnSource.Visibility = Visibility.Collapsed;

            DatashortcutRelationsViewModel.Grouping = Grouping.BySource;
        }

        /// <summary>
        /// Same steps keyed on DataShortcutName, hiding the shortcut column.
        /// </summary>
        private void byDataShortcut_Click(object sender, RoutedEventArgs e)
        {
            byMaster.IsChecked = false;
            bySource.IsChecked = false;
            byDataShortcut.IsChecked = true;
            ByDataShortcutTlb.IsChecked = true;

            if (_dataGridCollection != null && _dataGridCollection.CanGroup)
            {
                _dataGridCollection.GroupDescriptions.Clear();
                _dataGridCollection.GroupDescriptions.Add(new PropertyGroupDescription("DataShortcutName"));

                _dataGridCollection.SortDescriptions.Clear();
                _dataGridCollection.SortDescriptions.Add(new SortDescription("DataShortcutName", ListSortDirection.Ascending));
            }
            if (_dataGridCollection != null)
            {
                _dataGridCollection.Filter = DatashortcutRelationsViewModel.FilterItem;
            }
            DataGrid.ItemsSource = _dataGridCollection;

            columnMaster.Visibility = Visibility.Visible;
            columnShortcut.Visibility = Visibility.Collapsed;
            columnSource.Visibility = Visibility.Visible;

            DatashortcutRelationsViewModel.Grouping = Grouping.ByDataShortcut;
        }

        /// <summary>
        /// Applies master grouping when the window loads, which also sets the filter that
        /// RequestUpdateFilter later refreshes.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            byMaster_Click(null, e);
        }

        /// <summary>
        /// Tells the model the window has closed.
        /// </summary>
        private void Window_Closed(object sender, EventArgs e)
        {
            DatashortcutRelationsViewModel.RaiseMasterViewClosed();
        }
    }
}
