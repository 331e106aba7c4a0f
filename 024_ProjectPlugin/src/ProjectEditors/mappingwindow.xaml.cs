/*
 * Modal dialog for editing a mapping held by a MappingViewModel set as its DataContext. The
 * constructor makes the plugin's main window its owner, hides the minimize and maximize buttons,
 * and moves focus into the content once loaded. When the DataContext becomes a MappingViewModel,
 * the data grid is handed to the model. OK commits through UpdateToObject and closes only if that
 * succeeds; Cancel closes without committing.
 */
using Microsoft.Win32;
using ProjectPlugin.Utils;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Utils;
using System;
using System.Diagnostics.CodeAnalysis;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using ProjectWise.Integrations.Common.Utils;

namespace ProjectPlugin.ProjectEditors
{
    /// <summary>
    /// Interaction logic for MappingWindow.xaml
    /// </summary>
    public partial class MappingWindow : Window
    {
        private DataGridColumnResizer _ColumnResizer;

        public MappingWindow()
        {
            // to have modal dialog showed over a window of this assembly rather
            // than over the main process window.
            var wih = new System.Windows.Interop.WindowInteropHelper(this);
            // The owner is set through the native handle, so the dialog stays above the plugin's
            // main window.
            wih.Owner = ProjectPlugin.Application.MainWindow;

            InitializeComponent();
            // Moves focus to the first focusable element so the keyboard works right away.
            Loaded += (sender, e) => MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
            DataContextChanged += MappingWindow_DataContextChanged;
            SourceInitialized += (x, y) => this.HideMinimizeAndMaximizeButtons();
        }

        /// <summary>
        /// Created on first use, by which time the grid from the XAML exists.
        /// </summary>
        private DataGridColumnResizer ColumnResizer
        {
            get
            {
                if (_ColumnResizer == null)
                {
                    _ColumnResizer = new DataGridColumnResizer(grid);
                }
                return _ColumnResizer;
            }
        }

        private void LayoutUpdate(object sender, EventArgs e)
        {
            // The columns are refitted on every layout update.
            ColumnResizer.TwoColumnResize();
        }

        private void MappingWindow_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            var model = DataContext as MappingViewModel;
            if (model != null)
            {
                // The model gets a direct reference to the grid, alongside its bindings.
                model._grid = grid;
            }
        }

        private void ComboBox_Loaded(object sender, RoutedEventArgs e)
        {
            var combo = sender as ComboBox;
            if (combo != null)
            {
                // The combo box opens its drop-down and takes focus as soon as it loads, so a
                // choice can be made without an extra click.
                combo.IsDropDownOpen = true;
                combo.Focus();
            }
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            MappingViewModel model = DataContext as MappingViewModel;
            if (model != null)
            {
                // Setting DialogResult closes the dialog; if the commit fails, the window stays
                // open.
                if (model.UpdateToObject())
                {
                    DialogResult = true;
                }
            }
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            // Closing without setting DialogResult makes ShowDialog return false.
            Close();
        }

        private void ComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // The combo box is refreshed from its source after each selection, so it shows the
            // value the view model actually holds.
            var comboxBinding = ((ComboBox)sender).GetBindingExpression(ComboBox.SelectedItemProperty);
            if (comboxBinding != null)
            {
                comboxBinding.UpdateTarget();
            }
        }

        private void grid_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Space starts editing the current cell from the keyboard.
            if (e.Key == Key.Space)
            {
                grid.BeginEdit();
            }
        }
    }
}
