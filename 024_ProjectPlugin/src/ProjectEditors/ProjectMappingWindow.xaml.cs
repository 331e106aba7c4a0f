/*
 * Hosts a MappingViewModel in a modal dialog. When the DataContext is set, it hands the grid to
 * the view model, groups MappingItems by SourceType, and rebuilds that view on the dispatcher
 * whenever MappingItems is replaced. OK closes the dialog only after the view model accepts the
 * edits. Keyboard handlers adjust how combo box cells edit.
 */
using PwdiProjectPresentation;
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Interop;
using ProjectWise.Integrations.Common.Utils;

namespace ProjectPlugin.ProjectEditors
{
    /// <summary>
    /// Interaction logic for ProjectMappingWindow.xaml
    /// </summary>
    public partial class ProjectMappingWindow : Window
    {
        DataGridColumnResizer _ColumnResizer;

        /// <summary>
        /// Created on first use, after InitializeComponent has assigned grid.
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
            ColumnResizer.TwoColumnResize();
        }

        public ProjectMappingWindow()
        {
            // Sets the native owner handle from Application.MainWindow, before the window is
            // built, so the dialog is tied to that window.
            WindowInteropHelper helper = new WindowInteropHelper(this);
            helper.Owner = Application.MainWindow;

            InitializeComponent();
            Loaded += (sender, e) =>
            {
                MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
            };

            DataContextChanged += MappingWindow_DataContextChanged;
            SourceInitialized += (x, y) => { this.HideMinimizeAndMaximizeButtons(); };
        }

        void MappingWindow_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if(DataContext is MappingViewModel vm)
            {
                vm._grid = grid;
                vm.PropertyChanged += Vm_PropertyChanged;
                // With no items yet, grouping waits until a MappingItems change notification
                // arrives.
                if (vm.MappingItems != null)
                {
                    SetupMappingPresentaton(vm);
                }
            }
        }

        private void SetupMappingPresentaton(MappingViewModel vm)
        {
            var collectionView = CollectionViewSource.GetDefaultView(vm.MappingItems);

            if (collectionView != null)
            {
                collectionView.GroupDescriptions.Clear();
                // Items are grouped into sections by their SourceType property; clearing first
                // keeps repeated setups from stacking groups.
                collectionView.GroupDescriptions.Add(new PropertyGroupDescription("SourceType"));
            }

            grid.ItemsSource = collectionView;
        }


        private void Vm_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if(e.PropertyName == "MappingItems")
            {
                if(sender is MappingViewModel vm)
                {
                    // The notification may arrive off the UI thread, so the view is rebuilt
                    // through the Dispatcher.
                    this.Dispatcher.Invoke(() => { SetupMappingPresentaton(vm); });
                }
            }
        }

        private void ComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Re-reads SelectedItem from the bound source, so the combo shows whatever value the
            // view model kept.
            var bindingExpression = ((ComboBox)sender).GetBindingExpression(Selector.SelectedItemProperty); if (bindingExpression != null) bindingExpression.UpdateTarget();
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            if (DataContext is MappingViewModel vm)
            {
                // If UpdateToObject returns false, the dialog stays open; setting DialogResult
                // closes it and makes ShowDialog return true.
                if (vm.UpdateToObject())
                {
                    DialogResult = true;
                }
            }
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        private void grid_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Space)
            {
                grid.BeginEdit();
            }
        }

        private void ComboBox_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (sender is ComboBox combo)
            {
                // Swallowing Tab while the list is open keeps focus inside the combo during a
                // selection.
                if (combo.IsDropDownOpen && e.Key == Key.Tab)
                {
                    e.Handled = true;
                }
            }
        }

        private void ComboBox_Loaded(object sender, RoutedEventArgs e)
        {
            if(sender is ComboBox combo)
            {
                combo.IsDropDownOpen = true;
                combo.Focus();
            }
        }
    }
}
