using System.Windows;
using System.Windows.Controls;

namespace PwdiProjectPresentation.ProjectEditors
{
  /// <summary>
  /// Interaction logic for ProjectWizard2Props.xaml
  /// </summary>
  public partial class ProjectWizard2Props : UserControl
  {
    public ProjectWizard2Props()
    {
      InitializeComponent();
    }
  }
}
