/*
 * Code-behind for the properties page "no association" view; InitializeComponent loads its XAML
 * content.
 */
using System.Windows;
using System.Windows.Controls;

namespace ConnectProjectsIntegration.Ui.ProjectPropertiesPage
{
    public partial class NoAssociationView : UserControl
    {
        public NoAssociationView()
        {
            InitializeComponent();
        }
    }
}
