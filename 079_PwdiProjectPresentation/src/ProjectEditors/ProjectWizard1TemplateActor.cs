/*
 * Handles the template page of the project wizard. Each handler returns an error text, or an empty
 * string to let the wizard proceed. OnNext resolves the user's choice of no template, a browsed
 * template or a recent template into ProjInfo.Template.
 */
using PwdiProject;
using PwdiProjectPresentation.ProjectPresentation;
using PwdiProjectPresentation.Utils;
using SolriLia;
using System;

namespace PwdiProjectPresentation.ProjectEditors
{
    public class ProjectWizard1TemplateActor : Controls.IWizPageActor
    {
        private ProjectTemplateInfoVm _vm;
        public ProjectWizard1TemplateActor(ProjectTemplateInfoVm vm)
        {
            _vm = vm;
        }

        public string OnShow()
        {
            return string.Empty;
        }

        public string OnBack()
        {
            return string.Empty;
        }
        /// <summary>
        /// Returns fixed non-empty text, unlike the other handlers.
        /// </summary>
        public string OnFinish()
        {
            return "Not Supported";
        }
        public string OnNext()
        {
            var vm = _vm;
            // Choosing none clears both template references, so later steps see no template.
            if (vm.IsNone)
            {
                vm.Template = null;
                vm.ProjInfo.Template = null;
                return string.Empty;
            }
            if ((vm.IsBrowsed && vm.Template == null) || 
                (vm.IsRecent && vm.RecentTemplate == null)
                )
            {
                return LocalizedStrings.ProjWizError_TemplateProjectIsNotSelected;
            }
            ProjectDocument templateProject = null;
            try
            {
                // A browsed template is already loaded, while a recent one is loaded by its Odmaid
                // through the project browser. A NotSupportedException from that load becomes the
                // page's error text.
                templateProject = vm.IsBrowsed
                    ? vm.Template
                    : vm.ProjInfo.ProjBrowserVM.LoadProject(vm.RecentTemplate.Odmaid, vm.RecentTemplates);
            }
            catch (NotSupportedException e)
            {
                return e.Message;
            }
            if (templateProject == null)
            {
                return LocalizedStrings.ProjWizError_TemplateProjectIsNotSelected;
            }

            vm.ProjInfo.Template = templateProject;
            // Only a browsed template is added to the recent list, since a recent one came from
            // it.
            if (vm.IsBrowsed)
            {
                vm.RecentTemplates.AddProjectDocument(vm.Template.Document);
            }

            return string.Empty;
        }
    }
}
