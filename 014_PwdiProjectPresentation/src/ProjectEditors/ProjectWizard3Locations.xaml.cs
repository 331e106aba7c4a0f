/*
 * Copies the node selected in the tree to SelectedLocation on ProjectInfoVm; any selection that is
 * not a BaseTreeNodeWithCommandsVm is passed on as null.
 */
using System.Windows;
using System.Windows.Controls;

namespace PwdiProjectPresentation.ProjectEditors
{
  using NodeViewModels;
  /// <summary>
  /// Interaction logic for ProjectWizard3Locations.xaml
  /// </summary>
  public partial class ProjectWizard3Locations : UserControl
  {
    public ProjectWizard3Locations()
    {
      InitializeComponent();
    }

    private void TreeView_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
    {
      var treeView = sender as TreeView;
      BaseTreeNodeWithCommandsVm nodeVm = treeView.SelectedItem as BaseTreeNodeWithCommandsVm;
      if (this.DataContext is ProjectInfoVm)
        (this.DataContext as ProjectInfoVm).SelectedLocation = nodeVm;
    }
  }
}
