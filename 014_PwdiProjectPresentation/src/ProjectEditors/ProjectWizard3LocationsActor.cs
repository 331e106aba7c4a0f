/*
 * Final wizard page with nothing to validate. Finish creates the project from the temporary
 * project that ProjectWizard2PropsActor.OnNext builds, and opens it when an ID comes back. The
 * other buttons do nothing.
 */
using PwdiProject;
using PwdiProjectPresentation.Controls;
using PwdiProjectPresentation.NodeViewModels;
using System.Linq;

namespace PwdiProjectPresentation.ProjectEditors
{
  public class ProjectWizard3LocationsActor : IWizPageActor
  {
    private ProjectInfoVm _vm;

    public ProjectWizard3LocationsActor(ProjectInfoVm vm)
    {
      _vm = vm;
    }

    private string Validate()
    {
      return string.Empty;
    }

    public string OnBack()
    {
      return string.Empty;
    }

    public string OnFinish()
    {
      string message = Validate();
      if (!string.IsNullOrEmpty(message))
        return message;

      var odmaId = _vm.CreateFromTempTemplateProject();
      if (odmaId != null)   // Create from temp succeeded
        _vm.ProjBrowserVM.OpenProject(odmaId);
      return string.Empty;
    }

    public string OnNext()
    {
      return string.Empty;
    }

    public string OnShow()
    {
      return string.Empty;
    }
  }
}
