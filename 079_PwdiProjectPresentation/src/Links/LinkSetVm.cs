/*
 * Holds one row of the link-management grid: a named link with its head item, the full list of
 * versions and the version the user has picked, raising change notifications so bindings and the
 * owning dialog's commands stay in step.
 */
using System.Collections.Generic;
using ProjectWise.Integrations.Common.Utils;
using PwdiProject;

namespace PwdiProjectPresentation.Links
{
    public class LinkSetVm : PropertyObservable
    {
        private PwdiProject.ProjectItem _selectedVersion;
        public ManageLinksVm ManageLinksVm { get; set; }
        public string Name { get; set; }
        public ProjectItem Head { get; set; }
        public ProjectItem InitiallySelectedVersion { get; set; }
        public List<ProjectItem> AllVersions { get; set; }
        public ProjectItem SelectedVersion
        {
            get { return _selectedVersion; }
            set 
            {
                // Returning early on an equal value avoids redundant notifications and command
                // re-evaluation.
                if (_selectedVersion == value)
                    return;
                _selectedVersion = value ;
                OnPropertyChanged(PropertySupport.ExtractPropertyName<PwdiProject.ProjectItem>(() => SelectedVersion));
                // IsVersionChanged is computed from SelectedVersion, so it has to be announced
                // here too or bound views would keep a stale value.
                OnPropertyChanged(PropertySupport.ExtractPropertyName<bool>(() => IsVersionChanged));
                // The owner's commands are re-queried on each change; ManageLinksVm may be unset,
                // hence the guard.
                if (ManageLinksVm != null)
                {
                    ManageLinksVm.ResetChangesCmd.RaiseCanExecuteChanged();
                    ManageLinksVm.SwitchToActiveCmd.RaiseCanExecuteChanged();
                }

            }
        }

        public bool IsVersionChanged
        {
            // Selecting the initial version again makes this false once more.
            get { return SelectedVersion != InitiallySelectedVersion; }
        }

    }
}
