/*
 * Holds two wizard page actors that share one ProjectInfoVm. The properties page validates the
 * name and the location for the chosen storage type. Its Next builds a temporary template project
 * and re-initialises the locations, and its Finish builds and opens the project directly. The
 * locations page's Finish calls CreateFromTempTemplateProject without building the temporary
 * project itself, so it follows the properties page's Next.
 */
using PwdiProject;
using PwdiProjectPresentation.ProjectPresentation;
using PwdiProjectPresentation.Utils;
using SolriLia;

namespace PwdiProjectPresentation.ProjectEditors
{
    public class ProjectWizard2PropsActor : Controls.IWizPageActor
    {
        private ProjectInfoVm _vm;
        public ProjectWizard2PropsActor(ProjectInfoVm vm)
        {
            _vm = vm;
        }
        /// <summary>
        /// The checks run in order and the first failure wins. For example, an empty name is
        /// reported even when the location is also missing. A connected project needs an associated
        /// ID whatever the storage type.
        /// </summary>
        private string Validate()
        {
            if (string.IsNullOrEmpty(_vm.ProjName))
            {
                return LocalizedStrings.ProjWizError_ProjectNameIsEmpty;
            }
            if (_vm.StorageType == SourceType.ProjectWise && _vm.ProjectFolder == null)
            {
                return LocalizedStrings.ProjWizError_PWLocationIsNotSet;
            }
            if (_vm.StorageType == SourceType.Connect && _vm.ConnectProjectDocument == null)
            {
                return LocalizedStrings.ProjWizError_ShareLocationIsNotSet;
            }
            if (_vm.HasConnectedProject && string.IsNullOrEmpty(_vm.AssociatedProjectID))
            {
                return LocalizedStrings.ProjWizError_AssociatedConnectProjectIsNotSet;
            }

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
        /// <summary>
        /// Creates and opens the project only when the temporary template project was built. It
        /// returns empty even when either step yields null.
        /// </summary>
        public string OnFinish()
        {
            var err = Validate();
            if (!string.IsNullOrEmpty(err))
            {
                return err;
            }
            var tmpProj = _vm.CreateTempTemplateProject();
            if (tmpProj != null)
            {
                var openedProj = _vm.CreateFromTempTemplateProject();
                if (openedProj != null)
                {
                    _vm.ProjBrowserVM.OpenProject(openedProj);
                }
            }
            return string.Empty;
        }

        public string OnNext()
        {
            var err = Validate();
            if (!string.IsNullOrEmpty(err))
            {
                return err;
            }
            var createdTemplateProject = _vm.CreateTempTemplateProject();
            // The result is passed on even when it is null.
            _vm.ReInitLocations(createdTemplateProject);
            return string.Empty;
        }
    }

    public class ProjectWizard3LocationsActor : Controls.IWizPageActor
    {
        private ProjectInfoVm _vm;
        public ProjectWizard3LocationsActor(ProjectInfoVm vm)
        {
            _vm = vm;
        }
        /// <summary>
        /// Always empty, so the check in OnFinish never stops this page.
        /// </summary>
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
            var err = Validate();
            if (!string.IsNullOrEmpty(err))
            {
                return err;
            }

            // create project tree
            // open a document
            var openedProj = _vm.CreateFromTempTemplateProject();
            // The project browser opens the project only when creation produced one.
            if (openedProj != null)
            {
                _vm.ProjBrowserVM.OpenProject(openedProj);
            }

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
