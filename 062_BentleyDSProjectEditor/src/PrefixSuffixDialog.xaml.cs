/*
 * Opens the prefix/suffix window modally over the main window. It binds a new
 * PrefixSuffixViewModel with renaming of names switched on, and disposes the view model once the
 * window closes.
 */
using System.Diagnostics.CodeAnalysis;
using System.Windows;
using System.Windows.Controls;

namespace Bentley.DSProjectEditor
{
    public partial class PrefixSuffixDialog : Window
    {
        public PrefixSuffixDialog()
        {
            InitializeComponent();
        }

        public PrefixSuffixViewModel PrefixSuffixViewModel
        {
            get => DataContext as PrefixSuffixViewModel;
            set => DataContext = value;
        }

        public static void ShowDialog(ProjectEditorViewModel projectEditorViewModel)
        {
            var w = new PrefixSuffixDialog {Owner = Application.Current.MainWindow};
            // Setting ProjectEditorViewModel in the initializer runs its setter, which reads the
            // editor's current selection. That selection must therefore be in place before this
            // call.
            using (var prefixSuffixViewModel = new PrefixSuffixViewModel() {ProjectEditorViewModel = projectEditorViewModel, InNames = true })
            {
                w.PrefixSuffixViewModel = prefixSuffixViewModel;
                w.ShowDialog();
            }
        }
    }
}
