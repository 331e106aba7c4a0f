/*
 * Code-behind of a WPF user control whose constructor only loads its XAML-declared content.
 */
using System.Windows.Controls;

namespace Bentley.ProjectWise.ConnectIntegration.WizardProjectAssociationControl
{
    public partial class AssociationControlView : UserControl
    {
        public AssociationControlView()
        {
            InitializeComponent();
        }
    }
}
