/*
 * Code-behind for the template page of the project wizard. All of its content comes from XAML.
 */
using System.Windows.Controls;

namespace PwdiProjectPresentation.ProjectEditors
{
    /// <summary>
    /// Interaction logic for ProjectWizard1Template.xaml
    /// </summary>
    public partial class ProjectWizard1Template : UserControl
    {
        public ProjectWizard1Template()
        {
            InitializeComponent();
        }
    }
}
