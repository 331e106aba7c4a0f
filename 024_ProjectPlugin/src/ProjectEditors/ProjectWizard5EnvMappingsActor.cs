/*
 * Drives the environment-mapping page of the project wizard through `TemplateProjMappingVm`.
 * `OnShow` rebinds the model to the template project and the active Revit document. `OnNext`
 * stores the mapping on `ProjInfo`, or clears it when unnamed. `OnFinish` runs `OnNext`, adds the
 * stored mappings to the temporary template, creates the project and opens it. An empty string
 * returned from a handler means no error.
 */
using PwdiProjectPresentation.Controls;

namespace ProjectPlugin.ProjectEditors
{
    using Autodesk.Revit.DB;
    using PwdiProject;
    using ProjectWise.Integrations.Common.Utils;
    using PwdiProjectPresentation.ProjectEditors;
    using System.Windows.Controls;
    using PwdiProjectPresentation.Messages;

    internal class ProjectWizard5EnvMappingsActor : IWizPageActor
    {
        private TemplateProjMappingVm _vm;

        public ProjectWizard5EnvMappingsActor(TemplateProjMappingVm vm)
        {
            _vm = vm;
        }

        private string Validate()
        {
            // Returns an empty string, so validation never blocks the page.
            return string.Empty;
        }

        public string OnBack()
        {
            return string.Empty;
        }

        public string OnFinish()
        {
            // A non-empty message from `OnNext` is returned unchanged and stops the finish.
            var res = OnNext();
            if (!string.IsNullOrEmpty(res)) return res;

            // With no mapping name, finishing returns early, so no mappings are added and no
            // project is created.
            if (string.IsNullOrEmpty(_vm.Name)) return string.Empty;
            if (_vm.ProjInfo.ProjectMapping != null)
                _vm.ProjInfo.TempProjectTemplate.Add(_vm.ProjInfo.ProjectMapping);
            if (_vm.ProjInfo.EnvironmentMapping != null)
                _vm.ProjInfo.TempProjectTemplate.Add(_vm.ProjInfo.EnvironmentMapping);
            // A null path means nothing is opened in the project browser.
            var path = _vm.ProjInfo.CreateFromTempTemplateProject();
            if (path != null)
            {
                _vm.ProjInfo.ProjBrowserVM.OpenProject(path);
            }
            return string.Empty;
        }

        public string OnNext()
        {
            // Environment mapping
            
            var res = Validate();
            if (!string.IsNullOrEmpty(res)) return res;

            // `GetMapping` writes the edited rows back before the mapping is stored.
            if (!string.IsNullOrEmpty(_vm.Name))
            {
                _vm.ProjInfo.EnvironmentMapping = _vm.GetMapping();
            }
            else
            {
                _vm.ProjInfo.EnvironmentMapping = null;
            }
            return string.Empty;
        }

        public string OnShow()
        {
            // Passes null when no UI document is active; `Reset` does nothing if both the project
            // and the document are unchanged.
            _vm.Reset(_vm.ProjInfo.TempProjectTemplate, Application.Instance.UIApp.ActiveUIDocument != null ? Application.Instance.UIApp.ActiveUIDocument.Document : null);

            return string.Empty;
        }
    }
}
