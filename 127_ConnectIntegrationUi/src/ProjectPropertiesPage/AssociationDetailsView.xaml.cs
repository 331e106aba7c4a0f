/*
 * Code-behind for a XAML user control; its constructor only calls InitializeComponent, which
 * builds the control from its markup.
 */
using System.Windows;
using System.Windows.Controls;
using ConnectProjectsIntegration.Ui.Resources;
using ConnectProjectsIntegration.Ui.Utils;

namespace ConnectProjectsIntegration.Ui.ProjectPropertiesPage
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
