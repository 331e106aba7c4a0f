/*
 * Code-behind for the license warning window; its constructor only loads the XAML-defined content
 * through InitializeComponent.
 */
using System.Windows;
using System.Windows.Controls;

namespace ConnectProjectsIntegration.Ui.ProjectChooser
{
    /// <summary>
    /// Interaction logic for LicenseWarningView.xaml
    /// </summary>
    public partial class LicenseWarningView : Window
    {
        public LicenseWarningView()
        {
            this.InitializeComponent();
        }
    }
}
