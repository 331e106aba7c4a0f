using System.Windows;
using System.Windows.Controls;
using ConnectIntegration.Ui.Resources;
using ConnectIntegration.Ui.Utils;

namespace ConnectIntegration.Ui.ProjectPropertiesPage
    {
    /// <summary>
    /// Interaction logic for AssociationDetailsView.xaml
    /// </summary>
    public partial class AssociationDetailsView : UserControl
        {
        // Constructor
        public AssociationDetailsView()
            {
            InitializeComponent();
            }
        }
    }
