using System.Windows;
using System.Windows.Controls;


namespace ConnectProjectsIntegration.Ui.ProjectPropertiesPage
{
    /// <summary>
    /// This user control is a button with drop down menu.
    /// The drop down menu's are defined in xaml.
    /// For an intro to user controls see http://msdn.microsoft.com/en-us/library/vstudio/bb613551.aspx .
    /// </summary>
    public partial class AssociationSplitButton 
        : UserControl
    {
        public AssociationSplitButton()
        {
            this.InitializeComponent();
        }
    }
}
