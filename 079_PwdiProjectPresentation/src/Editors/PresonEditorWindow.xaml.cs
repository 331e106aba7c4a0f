/*
 * Shows a PersonEditorViewModel, taken as its DataContext, in a dialog owned by the main window.
 * OK copies the selections into the person and closes with true. Cancel closes without that copy,
 * so ShowDialog returns false.
 */
using System.Windows;
using System.Windows.Input;
using PwdiProject;
using ProjectWise.Integrations.Common.Utils;

namespace PwdiProjectPresentation.Editors
{
	/// <summary>
	/// Interaction logic for PresonEditorWindow.xaml
	/// </summary>
	public partial class PresonEditorWindow
	{
		public PresonEditorWindow()
		{
			new System.Windows.Interop.WindowInteropHelper(this) { Owner = PwdiProjectPresentation.ProjectPresentation.ProjectBrowserViewModel.MainWindow };
			InitializeComponent();
			// Moving focus forward after load puts it on the first focusable control.
			Loaded += (sender, e) => MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
			SourceInitialized += (x, y) => this.HideMinimizeAndMaximizeButtons();
		}

		private void Ok_Click(object sender, RoutedEventArgs e)
		{
			((PersonEditorViewModel)DataContext).UpdateDataFromModelToObject();
			DialogResult = true;
			Close();
		}

		private void Cancel_Click(object sender, RoutedEventArgs e)
		{
			Close();
		}
	}
}
