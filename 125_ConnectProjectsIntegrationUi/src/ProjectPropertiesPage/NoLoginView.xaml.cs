/*
 * Code-behind for the properties page sign-in view; InitializeComponent loads its XAML-defined
 * content.
 */
using System.Windows;
using System.Windows.Controls;

namespace ConnectProjectsIntegration.Ui.ProjectPropertiesPage
{
    public partial class NoLoginView : UserControl
    {
        public NoLoginView()
        {
            InitializeComponent();
        }
    }
}
