/*
 * Code-behind for the properties page error view; InitializeComponent loads its XAML-defined
 * content.
 */
using System.Windows;
using System.Windows.Controls;

namespace ConnectProjectsIntegration.Ui.ProjectPropertiesPage
{
    public partial class ErrorView : UserControl
    {
        public ErrorView()
        {
            InitializeComponent();
        }
    }
}
