/*
 * Code-behind that only loads this user control's content from its XAML markup.
 */
using System.Windows.Controls;

namespace ConnectProjectsIntegration.Ui.CommonControls
{
    public partial class ProjectNameView : UserControl
    {
        public ProjectNameView()
        {
            this.InitializeComponent();
        }
    }
}
