/*
 * Drives the project-mapping wizard page through TemplateProjMappingVm. Showing the page resets it
 * from the temporary template and the active Revit document. Moving next stores its mapping in
 * ProjInfo. Finishing also adds the stored mappings to the template, creates the project and opens
 * it. A non-empty string from OnNext makes OnFinish return it without creating anything.
 */
using ZalteRen;
using ZalteRenPresentation.Controls;
using ZalteRenPresentation;
using System.Windows;
using Autodesk.Revit.DB;

namespace ProjectPlugin.ProjectEditors
{
    public class ProjectWizard4PrjMappingsActor : IWizPageActor
    {
        private TemplateProjMappingVm _vm;

        public ProjectWizard4PrjMappingsActor(TemplateProjMappingVm vm)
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
            string s = OnNext();
            if (!string.IsNullOrEmpty(s))
                return s;

            // Both stored mappings are added only when this page's name is filled in.
            if (false == string.IsNullOrEmpty(_vm.Name))
            {
                if (null != _vm.ProjInfo.ProjectMapping)
                    _vm.ProjInfo.TempProjectTemplate.Add(_vm.ProjInfo.ProjectMapping);
                if (null != _vm.ProjInfo.EnvironmentMapping)
                    _vm.ProjInfo.TempProjectTemplate.Add(_vm.ProjInfo.EnvironmentMapping);

                // A null path skips opening the project.
                var path = _vm.ProjInfo.CreateFromTempTemplateProject();
                if (null != path)
                {
                    _vm.ProjInfo.ProjBrowserVM.OpenProject(path);
                }
            }

            return string.Empty;
        }

        public string OnNext()
        {
            string s = Validate();
            if (!string.IsNullOrEmpty(s))
                return s;

            // An empty name clears any mapping a previous pass stored.
            if (!string.IsNullOrEmpty(_vm.Name))
                _vm.ProjInfo.ProjectMapping = _vm.GetMapping();
            else
                _vm.ProjInfo.ProjectMapping = null;

            return string.Empty;
        }

        public string OnShow()
        {
            // Passes null as the document when no document is active.
            _vm.Reset(_vm.ProjInfo.TempProjectTemplate,
                      Application.Instance.UIApp.ActiveUIDocument != null ? Application.Instance.UIApp.ActiveUIDocument.Document : null);

            return string.Empty;
        }
    }
}
