using System.Windows;
using IssuesPresentation.FormRender;

namespace IssuesPresentation.Controls
{
    /// <summary>
    /// The issue's form (rendered in the web browser), its audit trail and its commands
    /// </summary>
    public partial class IssueEditForm : Window
    {
        public IssueEditForm(IssueFormVm vm)
        {
            InitializeComponent();
            DataContext = vm;
            vm._web = web;
            vm._auditTrailGrid = auditTrailGrid;
        }
    }
}
