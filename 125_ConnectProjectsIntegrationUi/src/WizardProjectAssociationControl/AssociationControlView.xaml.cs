using System.Windows.Controls;

namespace ConnectProjectsIntegration.Ui.WizardProjectAssociationControl
{
    public partial class AssociationControlView : UserControl
    {
        public AssociationControlView()
        {
            InitializeComponent();
        }
    }
}
