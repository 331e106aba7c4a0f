/*
 * Code-behind for the mapping dialog. When its DataContext becomes a MappingViewModel, the window
 * gives it the grid, subscribes to its PropertyChanged, and binds the grid to the default view of
 * MappingItems grouped by SourceType, rebuilding that view whenever the view model reports a new
 * MappingItems. Ok writes the edits back with UpdateToObject before closing, while Cancel closes
 * without doing so. Keyboard handlers adjust how cells and combo boxes are edited.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Input;
using Autodesk.Revit.UI;
using PwdiProject;
using PwdiProject.Extensions;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.Mappings;

namespace ProjectPlugin.ProjectEditors
{
    /// <summary>
    /// Interaction logic for ProjectMappingWindow
    /// </summary>
    public partial class ProjectMappingWindow : Window
    {
        public ProjectMappingWindow()
        {
            // Sets the native owner of this window to the handle in Application.MainWindow.
            var startuphelper = new System.Windows.Interop.WindowInteropHelper(this) { Owner = Application.MainWindow };

            this.InitializeComponent();
            // On load, focus moves to the first focusable element.
            this.Loaded += (s, e) => { MoveFocus(new TraversalRequest(FocusNavigationDirection.Next)); };
            DataContextChanged += new DependencyPropertyChangedEventHandler(MappingWindow_DataContextChanged);
            // SourceInitialized fires once the native window exists, which the helper needs to
            // hide the caption buttons.
            SourceInitialized += (x, y) => WindowExtensions.HideMinimizeAndMaximizeButtons(this);
        }

        void MappingWindow_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            var vm = this.DataContext as MappingViewModel;
            if (null != vm)
            {
                vm._grid = grid;
                vm.PropertyChanged += new PropertyChangedEventHandler(Vm_PropertyChanged);
                // When MappingItems is still null, the grid is set up later, when the view model
                // raises a change for it.
                if (null != vm.MappingItems)
                    SetupMappingPresentaton(vm);
            }
        }

        void SetupMappingPresentaton(MappingViewModel vm)
        {
            // The default view is shared by every binding to this collection. Group descriptions
            // are cleared first so repeated setups do not stack groupings.
            var view = CollectionViewSource.GetDefaultView(vm.MappingItems);
            if (null != view)
            {
                view.GroupDescriptions.Clear();
                view.GroupDescriptions.Add(new PropertyGroupDescription("SourceType"));
            }
            this.grid.ItemsSource = view;
        }

        void Vm_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == nameof(MappingViewModel.MappingItems))
            {
                var vm = sender as MappingViewModel;
                if (null != vm)
                    this.Dispatcher.Invoke(() => SetupMappingPresentaton(vm));
            }
        }

        private void ComboBox_Loaded(object sender, RoutedEventArgs e)
        {
            var cb = sender as ComboBox;
            if (null != cb)
            {
                // Opens the drop-down and takes focus as soon as the combo box loads, so selection
                // can start without another click.
                cb.IsDropDownOpen = true;
                cb.Focus();
            }
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            // DialogResult true tells the ShowDialog caller the edit was accepted, and
            // UpdateToObject copies the view model state back to the mapping.
            DialogResult = true;
            var vm = this.DataContext as MappingViewModel;
            if (null != vm)
                vm.UpdateToObject();
            Close();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        private void ComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Re-reads the bound source into SelectedItem, so the combo shows whatever value the
            // source actually holds after the change.
            var bindingExpression = ((ComboBox)sender).GetBindingExpression(Selector.SelectedItemProperty);
            if (null != bindingExpression)
                bindingExpression.UpdateTarget();
        }

        private void grid_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Space starts editing the current cell.
            if (e.Key == Key.Space)
                grid.BeginEdit();
        }

        private void ComboBox_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            var cb = sender as ComboBox;
            // Tab is swallowed while the drop-down is open, so focus stays in the combo box.
            if (null != cb && cb.IsDropDownOpen &&
                e.Key == Key.Tab)
                e.Handled = true;
        }
    }
}
