/*
 * Code-behind for the modal mapping editor window. When its DataContext becomes a
 * MappingViewModel, it hands that view model the grid and listens for MappingItems changes. On
 * each change it rebinds the grid to a view grouped by SourceType. Other handlers tune keyboard
 * editing of the grid and its combo boxes, and OK writes the view model back with UpdateToObject
 * before closing.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using ZalteRenPresentation;

namespace ProjectPlugin.ProjectEditors
{
    /// <summary>
    /// Interaction logic for ProjectMappingWindow.xaml
    /// </summary>
    public partial class ProjectMappingWindow : Window
    {
        #region Constructor
        public ProjectMappingWindow()
        {
            System.Windows.Interop.WindowInteropHelper wih = new System.Windows.Interop.WindowInteropHelper(this);
            // WindowInteropHelper.Owner takes a native window handle, so this ties the dialog to
            // the host's main window before it is shown.
            wih.Owner = Application.MainWindow;

            InitializeComponent();
            // Moves keyboard focus to the first focusable element once the window has loaded.
            Loaded += (sender, e) => MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
            this.DataContextChanged += new DependencyPropertyChangedEventHandler(MappingWindow_DataContextChanged);

            // Deferred to SourceInitialized, which WPF raises once the native window handle
            // exists.
            this.SourceInitialized += (x, y) =>
            {
                var thisWin = this as Window;
                thisWin.HideMinimizeAndMaximizeButtons();
            };
        }
        #endregion


        #region UI
        private DataGridColumnResizer _ColumnResizer = null;
        private DataGridColumnResizer ColumnResizer
        {
            get
            {
                // Created on first use, after InitializeComponent has set grid.
                if (null == _ColumnResizer)
                    _ColumnResizer = new DataGridColumnResizer(this.grid);
                return _ColumnResizer;
            }
        } 

        private void LayoutUpdate(object sender, EventArgs e)
        {
            ColumnResizer.TwoColumnResize();
        }

        private void MappingWindow_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            var vm = this.DataContext as MappingViewModel;
            if (null != vm)
            {
                vm._grid = grid;
                // A handler is added on every DataContext change; if MappingItems is still null,
                // setup waits until the view model announces MappingItems.
                vm.PropertyChanged += new System.ComponentModel.PropertyChangedEventHandler(Vm_PropertyChanged);
                if (null != vm.MappingItems)
                    SetupMappingPresentaton(vm);
            }
        }

        private void SetupMappingPresentaton(MappingViewModel vm)
        {
            var view = CollectionViewSource.GetDefaultView(vm.MappingItems);
            if (null != view)
            {
                // Cleared first so repeated setups do not stack a second SourceType grouping.
                view.GroupDescriptions.Clear();
                view.GroupDescriptions.Add(new PropertyGroupDescription("SourceType"));
            }

            grid.ItemsSource = view;
        }

        private void Vm_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            // Dispatcher.Invoke runs the rebind synchronously on the window's UI thread, so the
            // notification may arrive on another thread.
            if (e.PropertyName == "MappingItems")
            {
                var vm = sender as MappingViewModel;
                if (null != vm)
                    this.Dispatcher.Invoke(() => 
                    {
                        SetupMappingPresentaton(vm);
                    });
            }
        }

        private void ComboBox_Loaded(object sender, RoutedEventArgs e)
        {
            ComboBox cb = sender as ComboBox;
            if (null != cb)
            {
                // Opens the list as soon as the editing combo box appears, so a value can be
                // picked at once.
                cb.IsDropDownOpen = true;
                cb.Focus();
            }
        }

        private void ComboBox_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
            // UpdateTarget pulls SelectedItem back from the bound source, so the box shows what
            // the view model kept after the change.
            var bindingExpression = ((ComboBox)sender).GetBindingExpression(ComboBox.SelectedItemProperty);
            if (null != bindingExpression)
                bindingExpression.UpdateTarget();
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            // Setting DialogResult requires the window to have been opened with ShowDialog,
            // otherwise WPF throws; the mapping is written back after it is set.
            DialogResult = true;
            var vm = this.DataContext as MappingViewModel;
            if (null != vm)
                vm.UpdateToObject();
            Close();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            // Leaves DialogResult unset, so ShowDialog returns false and nothing is written back.
            Close();
        }

        private void grid_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Space)
                grid.BeginEdit();
        }

        private void ComboBox_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            ComboBox cb = sender as ComboBox;
            // Tab is swallowed only while the drop-down is open, so it cannot move focus out of
            // the cell in mid-selection.
            if (null != cb && cb.IsDropDownOpen && e.Key == Key.Tab)
                e.Handled = true;
        }
        #endregion
    }
}
