/*
 * Code-behind for a XAML user control whose constructor only runs InitializeComponent to build it
 * from markup.
 */
using System.Windows;
using System.Windows.Controls;

namespace ConnectIntegration.Ui.ProjectPropertiesPage
    {
    /// <summary>
    /// Interaction logic for NoAssociationView.xaml
    /// </summary>
    public partial class NoAssociationView : UserControl
        {
        // Constructor
        public NoAssociationView()
            {
            InitializeComponent();
            }
        }
    }
