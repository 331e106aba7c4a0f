/*
 * Runs the modal mapping dialog, whose data grid of mapping rows is shared with a MappingViewModel
 * each time the data context changes. On load, focus moves to the first focusable element, and a
 * combo box in the grid opens its drop-down and takes focus as soon as it appears. OK pushes the
 * edits into the model through UpdateToObject before closing, while Cancel closes without doing
 * so. The column resizer is created on first use and reused for later layout passes.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Interop;
using PwdiProjectPresentation;

namespace ProjectPlugin.ProjectEditors
{
    /// <summary>
    /// Interaction logic for MappingWindow.xaml
    /// </summary>
    public partial class MappingWindow
    {
        private DataGridColumnResizer _ColumnResizer;

        public MappingWindow()
        {
            // The owner is set through a window handle, so the dialog stays above the host
            // application's main window.
            var wih = new WindowInteropHelper(this);
            wih.Owner = Application.MainWindow;

            InitializeComponent();
            Loaded += (sender, e) => MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));

            DataContextChanged += MappingWindow_DataContextChanged;
            SourceInitialized += (x, y) => this.HideMinimizeAndMaximizeButtons();
        }

        /// <summary>
        /// The resizer is built on first access, when grid already exists, and the same instance
        /// serves every layout update.
        /// </summary>
        private DataGridColumnResizer ColumnResizer
        {
            get
            {
                if (_ColumnResizer == null) _ColumnResizer = new DataGridColumnResizer(grid);
                return _ColumnResizer;
            }
        }

        private void LayoutUpdate(object sender, EventArgs e)
        {
            ColumnResizer.TwoColumnResize();
        }

        private void MappingWindow_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // The view model keeps a reference to this grid, so replacing the data context with
            // another MappingViewModel points that one at the grid too.
            if (DataContext as MappingViewModel != null)
                (DataContext as MappingViewModel)._grid = grid;
        }

        private void ComboBox_Loaded(object sender, RoutedEventArgs e)
        {
            var cb = sender as ComboBox;
            if (cb == null) return;

            // Opening the drop-down as soon as the combo box is created lets one click or key
            // press pick a value.
            cb.IsDropDownOpen = true;
            cb.Focus();
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            // The result is set before the model update, and Close runs after it, so the caller
            // sees true only from this path.
            DialogResult = true;

            var vm = DataContext as MappingViewModel;
            if (vm != null) vm.UpdateToObject();

            Close();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            // Closes without calling UpdateToObject, so edits made in the grid are not written to
            // the model.
            Close();
        }

        private void ComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // fire SelectedItem Binding updation, because ok button excecute.
            var bindingExpression = ((ComboBox)sender).GetBindingExpression(Selector.SelectedItemProperty);
            if (bindingExpression != null) bindingExpression.UpdateTarget();
        }

        private void grid_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Space starts editing the current cell, which for a combo box column loads the combo
            // box and opens its list.
            if (e.Key == Key.Space) grid.BeginEdit();
        }
    }
}
