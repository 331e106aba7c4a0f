/*
 * A comment dialog whose view model is its DataContext; the OK button closes it with a true
 * result.
 */
using System.Windows;

namespace IssuesPresentation.Controls
{
    /// <summary>
    /// Asks for a comment (of a workflow transition)
    /// </summary>
    public partial class CommentDlg : Window
    {
        public CommentDlg()
        {
            InitializeComponent();
        }

        public CommentDlgVM VM
        {
            get { return DataContext as CommentDlgVM; }
            set { DataContext = value; }
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
        }
    }
}
