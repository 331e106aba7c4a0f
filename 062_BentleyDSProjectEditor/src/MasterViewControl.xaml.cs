/*
 * Keeps a single graph view in graphHolder that follows the relations view model of whichever tree
 * node is selected. It also reports that node to the ProjectEditorViewModel held in DataContext,
 * so its remove command re-checks whether it can run.
 */
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows;
using System.Collections.Generic;


namespace Bentley.DSProjectEditor
{
	/// <summary>
	/// Interaction logic for MasterViewControl.xaml
	/// </summary>
	public partial class MasterViewControl : UserControl
	{
		#region attributes
		private GraphViewControl _graphControl;
		#endregion

		#region constructors
		public MasterViewControl()
		{
			this.InitializeComponent();
		}
		#endregion
		#region properties
		private DatashortcutRelationsViewModel DatashortcutRelationsViewModel
		{
			get
			{
				return _graphControl?.DatashortcutRelationsViewModel;
			}
			set
			{
				// Reselecting a node that shares the current view model returns here, so the graph
				// is not rebuilt.
				if (_graphControl?.DatashortcutRelationsViewModel == value)
					return;

				if (_graphControl != null)
				{
					// The old graph is taken out of the holder and disposed before any new one is
					// built; a null value leaves the holder empty.
					this.graphHolder.Children.Remove(_graphControl);
					_graphControl.Dispose();
					_graphControl = null;
				}

				if (value != null)
				{
					_graphControl = new GraphViewControl(value);
					this.graphHolder.Children.Add(_graphControl);
				}
			}
		}


		#endregion

		#region methods
		#endregion

		#region eventhandlers
		private void treeView_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
		{
			RelTreeNodeViewBase item = this.treeView.SelectedItem as RelTreeNodeViewBase;
			if (item != null)
			{
				if (item.DatashortcutRelationsViewModel != null)
				{
					DatashortcutRelationsViewModel = item.DatashortcutRelationsViewModel;
					// Runs only for nodes with a view model; SelectSelf sets the Selection on the
					// same view model the graph now shows.
					item.SelectSelf();
				}
				((ProjectEditorViewModel)DataContext).SelectedExplorerNode = item;
				((ProjectEditorViewModel)DataContext).RemoveExplorerNodeCmd.RaiseCanExecuteChanged();
			}
			else
			{
				DatashortcutRelationsViewModel = null;
				((ProjectEditorViewModel)DataContext).SelectedExplorerNode = null;
				((ProjectEditorViewModel)DataContext).RemoveExplorerNodeCmd.RaiseCanExecuteChanged();
			}
		}

		private void treeView_PreviewMouseRightButtonDown(object sender, MouseButtonEventArgs e)
		{
		}
		#endregion
	}
}
