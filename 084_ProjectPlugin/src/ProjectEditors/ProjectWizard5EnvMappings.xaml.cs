/*
 * Code-behind for the environment-mapping wizard page, limited to grid editing: a lazily built
 * column resizer applied on layout updates, a combo box that opens and takes focus on load, a
 * refresh of the selected item after a change, and Space to start editing a cell.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using PwdiProjectPresentation;

namespace ProjectPlugin.ProjectEditors
{
    /// <summary>
    /// Interaction logic for ProjectWizard5EnvMappings.xaml
    /// </summary>
    public partial class ProjectWizard5EnvMappings : UserControl
    {
        #region Constructor
        public ProjectWizard5EnvMappings()
        {
            InitializeComponent();
        }
        #endregion

        #region UI
        private DataGridColumnResizer _ColumnResizer = null;
        private DataGridColumnResizer ColumnResizer
        {
            get
            {
                // Created on first use, so grid is already set by InitializeComponent.
                if (null == _ColumnResizer)
                    _ColumnResizer = new DataGridColumnResizer(this.grid);
                return _ColumnResizer;
            }
        }


        private void LayoutUpdate(object sender, EventArgs e)
        {
            ColumnResizer.TwoColumnResize();
        }

        private void ComboBox_Loaded(object sender, RoutedEventArgs e)
        {
            ComboBox cb = sender as ComboBox;
            if (null != cb)
            {
                cb.IsDropDownOpen = true;
                cb.Focus();
            }
        }

        private void ComboBox_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
            // UpdateTarget re-reads SelectedItem from the binding source, so the box shows the
            // bound value after the change.
            var bindingExpression = ((ComboBox)sender).GetBindingExpression(ComboBox.SelectedItemProperty);
            if (null != bindingExpression)
                bindingExpression.UpdateTarget();
        }

        private void grid_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Space)
                grid.BeginEdit();
        }
        #endregion
    }
}
