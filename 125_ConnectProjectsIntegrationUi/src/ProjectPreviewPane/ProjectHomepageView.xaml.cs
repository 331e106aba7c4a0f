using System.Windows.Controls;

namespace ConnectProjectsIntegration.Ui.ProjectPreviewPane
{
    public partial class ProjectHomepageView : UserControl
    {
        public ProjectHomepageView()
        {
            InitializeComponent();
        }
    }
}
