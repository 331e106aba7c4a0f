/*
 * Asks for a new name in an owned dialog. OK is enabled only while the name box is non-empty, and
 * an optional ValidateName callback can refuse the name and keep the window open. ShowDescription
 * shows or collapses the description label and its input together.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using ProjectWise.Integrations.Common.Utils;

namespace PwdiProjectPresentation.Editors
{
	/// <summary>
	/// Interaction logic for RenameWindow.xaml
	/// </summary>
	public partial class RenameWindow
	{
		public delegate bool ValidateNameDelegate(string name);

		public RenameWindow()
		{
			new System.Windows.Interop.WindowInteropHelper(this) { Owner = PwdiProjectPresentation.ProjectPresentation.ProjectBrowserViewModel.MainWindow };
			InitializeComponent();
			Loaded += (sender, e) => MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
			SourceInitialized += (x, y) => this.HideMinimizeAndMaximizeButtons();
		}

		bool _textSetupMade;

		public ValidateNameDelegate ValidateName { get; set; }

		public bool ShowDescription
		{
			get { return descriptionTb.Visibility == Visibility.Visible; }
			set
			{
				descriptionTb.Visibility = value ? Visibility.Visible : Visibility.Collapsed;
				descriptionInput.Visibility = value ? Visibility.Visible : Visibility.Collapsed;
			}
		}

		private void Ok_Click(object sender, RoutedEventArgs e)
		{
			// A null ValidateName accepts any name.
			if (ValidateName != null && !ValidateName(txtName.Text))
			{
				return;
			}
			DialogResult = true;
			Close();
		}

		private void Cancel_Click(object sender, RoutedEventArgs e)
		{
			Close();
		}

		private void TextBox_TextChanged(object sender, TextChangedEventArgs e)
		{
			// Only the first text change selects all the text; later changes leave the selection
			// alone.
			if (!_textSetupMade)
			{ 
				_textSetupMade = true;
				txtName.SelectAll();
			}
			Ok.IsEnabled = !string.IsNullOrEmpty(txtName.Text);
		}
	}
}
