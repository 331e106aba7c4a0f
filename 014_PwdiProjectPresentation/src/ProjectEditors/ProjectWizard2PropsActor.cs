/*
 * Checks the properties page of the project wizard and either prepares the next page or creates
 * the project at once. Validate returns the first unmet rule as a localized message: a name, then
 * a ProjectWise folder or share document for the storage type, then an associated project ID if
 * one is connected. OnNext builds a temporary project from the template and reinitializes the
 * locations from it. OnFinish builds the temporary project, creates the real one from it and opens
 * it when an ID comes back.
 */
using PwdiProject;
using PwdiProjectPresentation.Controls;
using PwdiProjectPresentation.NodeViewModels;
using System.Linq;
using PwdiProjectPresentation.ProjectPresentation;

namespace PwdiProjectPresentation.ProjectEditors
{
  public class ProjectWizard2PropsActor : IWizPageActor
  {
    private ProjectInfoVm _vm;

    public ProjectWizard2PropsActor(ProjectInfoVm vm)
    {
      _vm = vm;
    }

    private string Validate()
    {
      if (string.IsNullOrEmpty(_vm.ProjName))
        return LocalizedStrings.ProjWizError_ProjectNameIsEmpty;
      if (_vm.StorageType == SourceType.ProjectWise && _vm.ProjectFolder == null)
        return LocalizedStrings.ProjWizError_PWLocationIsNotSet;
      if (_vm.StorageType == SourceType.Connect && _vm.ConnectProjectDocument == null)
        return LocalizedStrings.ProjWizError_ShareLocationIsNotSet;
      if (_vm.HasConnectedProject && string.IsNullOrEmpty(_vm.AssociatedProjectID))
        return LocalizedStrings.ProjWizError_AssociatedConnectProjectIsNotSet;
      return string.Empty;
    }

    public string OnShow()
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

      var tempLoadedProject = _vm.CreateTempTemplateProject();
      if (tempLoadedProject != null)
      {
        var odmaId = _vm.CreateFromTempTemplateProject();
        if (odmaId != null)   // Create from temp succeeded
          _vm.ProjBrowserVM.OpenProject(odmaId);
      }

      return string.Empty;
    }

    public string OnNext()
    {
      string message = Validate();
      if (!string.IsNullOrEmpty(message))
        return message;

      // Create a temporary project based on the selected template
      // Init project locations with the control template project
      var tempLoadedProject = _vm.CreateTempTemplateProject();
      _vm.ReInitLocations(tempLoadedProject);
      return string.Empty;
    }
  }
}
