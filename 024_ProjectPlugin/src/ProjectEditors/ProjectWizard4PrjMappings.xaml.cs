/*
 * Serves as the mapping page of the project creation wizard. The control sets up its grid the same
 * way the mapping dialog does: grouping by SourceType, rebuilding on dispatcher when MappingItems
 * changes, plus the same keyboard handling. ProjectWizard4PrjMappingsActor answers the wizard's
 * page callbacks for a TemplateProjMappingVm. It moves the built mapping into ProjInfo and, on
 * finish, builds and opens the new project from the temporary template.
 */
using PwdiProjectPresentation;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System;
using PwdiProject;
using System.Windows.Data;
using System.ComponentModel;

namespace ProjectPlugin.ProjectEditors
{
    /// <summary>
    /// Interaction logic for ProjectWizard4PrjMappings.xaml
    /// </summary>
    public partial class ProjectWizard4PrjMappings : UserControl
    {
        DataGridColumnResizer _ColumnResizer;

        public ProjectWizard4PrjMappings()
        {
            InitializeComponent();

            DataContextChanged += MappingWindow_DataContextChanged;
        }
        void MappingWindow_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Each view model assigned as DataContext receives the grid and is subscribed.
            if (DataContext is MappingViewModel vm)
            {
                vm._grid = grid;
                vm.PropertyChanged += Vm_PropertyChanged;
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
                collectionView.GroupDescriptions.Add(new PropertyGroupDescription("SourceType"));
            }

            grid.ItemsSource = collectionView;
        }


        private void Vm_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "MappingItems")
            {
                if (sender is MappingViewModel vm)
                {
                    // Marshals the rebuild to the UI thread, since the change notification may
                    // come from elsewhere.
                    this.Dispatcher.Invoke(() => { SetupMappingPresentaton(vm); });
                }
            }
        }
        private DataGridColumnResizer ColumnResizer
        {
            get
            {
                if (_ColumnResizer == null)
                {
                    // Built lazily so that grid, assigned by InitializeComponent, already exists.
                    _ColumnResizer = new DataGridColumnResizer(grid);
                }
                return _ColumnResizer;
            }
        }

        private void LayoutUpdate(object sender, EventArgs e)
        {
            ColumnResizer.TwoColumnResize();
        }

        private void grid_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Space)
            {
                grid.BeginEdit();
            }
        }

        private void ComboBox_Loaded(object sender, RoutedEventArgs e)
        {
            if (sender is ComboBox combo)
            {
                combo.IsDropDownOpen = true;
                combo.Focus();
            }
        }

        private void ComboBox_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (sender is ComboBox combo)
            {
                if (combo.IsDropDownOpen && e.Key == Key.Tab)
                {
                    e.Handled = true;
                }
            }
        }

        private void ComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Pulls the bound value back into the combo after a selection, so the view model's
            // accepted value is shown.
            var bindingExpression = ((ComboBox)sender).GetBindingExpression(Selector.SelectedItemProperty); if (bindingExpression != null) bindingExpression.UpdateTarget();
        }

    }

    /// <summary>
    /// Every callback returns an error text, with an empty string meaning the step may proceed;
    /// OnFinish passes a non-empty result from OnNext straight back.
    /// </summary>
    class ProjectWizard4PrjMappingsActor : PwdiProjectPresentation.Controls.IWizPageActor
    {
        public ProjectWizard4PrjMappingsActor(TemplateProjMappingVm vm)
        {
            this._vm = vm;
        }

        /// <summary>
        /// Returns an empty string as written, so OnNext always proceeds.
        /// </summary>
        private string Validate()
        {
            return string.Empty;
        }

        public string OnBack()
        {
            return string.Empty;
        }

        /// <summary>
        /// OnNext runs first so that ProjectMapping reflects this page even when Finish is pressed
        /// without moving on.
        /// </summary>
        public string OnFinish()
        {
            string res = OnNext();

            if (!string.IsNullOrEmpty(res))
            {
                return res;
            }

            // An empty Name skips project creation but still reports success.
            if (!string.IsNullOrEmpty(_vm.Name))
            {
                if (_vm.ProjInfo.ProjectMapping != null)
                {
                    // Whichever of the project and environment mappings are set are added to the
                    // temporary template before the project is built from it.
                    _vm.ProjInfo.TempProjectTemplate.Add(_vm.ProjInfo.ProjectMapping);
                }
                if (_vm.ProjInfo.EnvironmentMapping != null)
                {
                    _vm.ProjInfo.TempProjectTemplate.Add(_vm.ProjInfo.EnvironmentMapping);
                }

                string newFname = _vm.ProjInfo.CreateFromTempTemplateProject();
                // A null file name means no project was created, and nothing is opened.
                if (newFname != null)
                {
                    _vm.ProjInfo.ProjBrowserVM.OpenProject(newFname);
                }
            }

            return string.Empty;
        }

        public string OnNext()
        {
            string res = Validate();
            if (!string.IsNullOrEmpty(res))
            {
                return res;
            }

            // A page without a Name contributes no mapping; clearing ProjectMapping stops an
            // earlier value from being used at finish.
            if (!string.IsNullOrEmpty(_vm.Name))
            {
                _vm.ProjInfo.ProjectMapping = _vm.GetMapping();
            }
            else
            {
                _vm.ProjInfo.ProjectMapping = null;
            }
            return string.Empty;
        }

        public string OnShow()
        {
            // Rebuilds the page from the temporary template each time it is shown, using the
            // active Revit document, or null when no document is open.
            _vm.Reset(_vm.ProjInfo.TempProjectTemplate, Application.Instance.UIApp.ActiveUIDocument != null ? Application.Instance.UIApp.ActiveUIDocument.Document : null);

            return string.Empty;
        }

        #region Fields
        private TemplateProjMappingVm _vm;
        #endregion Fields
    }
}
