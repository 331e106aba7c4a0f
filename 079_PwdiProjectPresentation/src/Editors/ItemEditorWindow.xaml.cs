/*
 * Modal dialog for editing an item: it attaches to the project browser window, moves focus into
 * its first control when loaded, then lets an ItemEditorViewModel data context run its own load
 * step.
 */
using PwdiProjectPresentation.ProjectPresentation;
using ProjectWise.Integrations.Common.Utils;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Input;

namespace PwdiProjectPresentation.Editors
{
	public partial class ItemEditorWindow : Window
	{
		public ItemEditorWindow() : base()
		{
			WindowInteropHelper wih = new WindowInteropHelper(this);
			wih.Owner = ProjectBrowserViewModel.MainWindow;

			
			InitializeComponent();

			new WindowLocationHolder(this, "ItemEditor", false);

			Loaded += (sender, e) =>
			{
				// Sends keyboard focus to the first focusable control in the window.
				MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
			};

			Loaded += (sender, e) =>
			{
				// Loaded handlers run in the order they are added, so this runs after the focus
				// move.
				OnLoad();
			};

			// Hide the maximize and minimize buttons on the title bar
			SourceInitialized += (x, y) =>
			{
				this.HideMinimizeAndMaximizeButtons();
			};
		}
			private void Ok_Click(object sender, RoutedEventArgs e)
			{
				DialogResult = true;
				Close();
			}
	
			private void Cancel_Click(object sender, RoutedEventArgs e)
			{
				// With DialogResult left unset, ShowDialog returns false.
				Close();
			}
	
			private void OnLoad()
			{
				if (DataContext is ItemEditorViewModel)
				{
					((ItemEditorViewModel)DataContext).OnLoad();
				}
			}
			
	}
}
