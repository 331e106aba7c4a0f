/*
 * A dialog where the user picks the form definition of a new issue; its FormDefinitionsVm is the
 * DataContext.
 */
using System.Windows;
using IssuesPresentation.FormRender;

namespace IssuesPresentation.Controls
{
    /// <summary>
    /// Lets the user choose the form of a new issue
    /// </summary>
    public partial class SelectFormDlg : Window
    {
        public SelectFormDlg()
        {
            InitializeComponent();
        }

        public FormDefinitionsVm FormDefinitionsVm
        {
            get { return DataContext as FormDefinitionsVm; }
            set { DataContext = value; }
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            // OK with no form selected sets DialogResult to false, which closes the modal dialog
            // as cancelled.
            DialogResult = FormDefinitionsVm != null && FormDefinitionsVm.SelectedFormDefinition != null;
        }
    }
}
