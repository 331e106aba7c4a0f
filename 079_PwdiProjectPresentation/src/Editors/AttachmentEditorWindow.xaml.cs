/*
 * Dialog that takes its view model from DataContext and reports OK through DialogResult.
 */
using System.Windows;
using PwdiProjectPresentation.ProjectPresentation;

namespace PwdiProjectPresentation.Editors
{
    /// <summary>
    /// Interaction logic for AttachmentEditorWindow.xaml: edits an attachment of the project's item
    /// </summary>
    public partial class AttachmentEditorWindow : Window
    {
        private readonly IProjectHolder _ph;

        public AttachmentEditorWindow(IProjectHolder ph)
        {
            _ph = ph;
            InitializeComponent();
        }

        public AttachmentVm AttachmentVm
        {
            // Yields null when DataContext is unset or holds another type.
            get { return DataContext as AttachmentVm; }
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            // In WPF, setting DialogResult closes a window shown with ShowDialog and makes that
            // call return true.
            DialogResult = true;
        }
    }
}
