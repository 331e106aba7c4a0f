/*
 * View model for choosing which version of each linked item is active. Its source is either a work
 * item's attachments in a master-models folder or the version heads of an external-content folder.
 * Each constructor builds one LinkSetVm per item that has at least two versions, selects the
 * currently active version, and then fills the lists of masters and locations that could be
 * affected. The two commands act on WorkingLinksScope and refresh each other's enabled state after
 * running. ApplyChanges asks for confirmation, checks that the switch is allowed, makes the chosen
 * versions active and reloads the affected links.
 */
using System.Linq;
using System.Collections.Generic;
using PwdiProject;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.ProjectPresentation;
using PwdiProjectPresentation.Utils;
using PwdiProjectPresentation.ProjectTree;

namespace PwdiProjectPresentation.Links
{
    public class ManageLinksVm : PropertyObservable
    {
        public RelayCommand SwitchToActiveCmd { get; set; }
        public RelayCommand ResetChangesCmd { get; set; }
        /// <summary>
        /// Both constructors call this only after their folder-role check passes, so on an early
        /// return both commands stay null.
        /// </summary>
        private void InitCommands()
        {
            SwitchToActiveCmd = new RelayCommand(SwitchToActiveCmdCanExecute, SwitchToActiveCmdExecute);
            ResetChangesCmd = new RelayCommand(ResetChangesCmdCanExecute, ResetChangesCmdExecute);
        }

        /// <summary>
        /// Falls back to every link set when the selection is null or empty, so the commands apply
        /// to the whole list by default.
        /// </summary>
        public List<LinkSetVm> WorkingLinksScope
        {
            get { return SelectedLinkVersions != null && SelectedLinkVersions.Any() ? SelectedLinkVersions : LinkVersions; }
        }

        public void SwitchToActiveCmdExecute(object parameter)
        {
            // Head is the first version whose Version string is null or empty; if no version
            // matches, SelectedVersion becomes null.
            WorkingLinksScope.ForEach(lv => { lv.SelectedVersion = lv.Head; });

            // Both commands are refreshed because changing selected versions alters both
            // can-execute results.
            SwitchToActiveCmd.RaiseCanExecuteChanged();
            ResetChangesCmd.RaiseCanExecuteChanged();
        }

        public bool ResetChangesCmdCanExecute(object parameter)
        {
            // True when any link set in scope no longer has the version it had when this view
            // model was built.
            return WorkingLinksScope.Any(lv => lv.InitiallySelectedVersion != lv.SelectedVersion);
        }

        public void ResetChangesCmdExecute(object parameter)
        {
            WorkingLinksScope.ForEach(lv => { lv.SelectedVersion = lv.InitiallySelectedVersion; });

            SwitchToActiveCmd.RaiseCanExecuteChanged();
            ResetChangesCmd.RaiseCanExecuteChanged();
        }

        public bool SwitchToActiveCmdCanExecute(object parameter)
        {
            // This reads only the explicit selection, not WorkingLinksScope, so with nothing
            // selected the command is disabled even though its execute method would act on every
            // set.
            return SelectedLinkVersions != null && SelectedLinkVersions.Any(lv => lv.Head != lv.SelectedVersion);
        }

        #region Constructors
        /// <summary>
        /// Returns early, leaving LinkVersions, Subject and the commands null, when the item has no
        /// parent folder or its folder role is not MasterModelsData.
        /// </summary>
        public ManageLinksVm(ProjectItem wipItem)
        {
            if (wipItem.ParentFolder == null || 
                wipItem.ParentFolder.FolderRole != FolderRole.MasterModelsData)
            {
                return;
            }

            InitCommands();

            Subject = wipItem.Name;
            LinkVersions = new List<LinkSetVm>();

            // Keeps only attachments that have a project item whose IsPwMapped is true.
            var attachments = wipItem.Attachments.Where(at => at.ProjectItem != null && at.ProjectItem.IsPwMapped);

            foreach (var at in attachments)
            {
                var allVersions = at.ProjectItem.GetAllVersions();
                // An item with a single version offers nothing to switch, so it is skipped; an
                // item with three versions yields one LinkSetVm offering three choices.
                if (allVersions.Count >= 2)
                {
                    var lsvm = new LinkSetVm
                    {
                        Name = at.Name,
                        ManageLinksVm = this,
                        AllVersions = allVersions,
                        Head = allVersions.FirstOrDefault(pi => string.IsNullOrEmpty(pi.Version)),
                        InitiallySelectedVersion = allVersions.FirstOrDefault(pi => pi.IsActive),
                    };
                    // Starting equal to the initial version means no set counts as changed until
                    // the user picks another.
                    lsvm.SelectedVersion = lsvm.InitiallySelectedVersion;
                    LinkVersions.Add(lsvm);
                }
            }

            UpdateAffectedArea();
        }

        /// <summary>
        /// Same flow as the work-item constructor, but the sets come from the version heads of the
        /// folder's items, and it returns early unless the folder role is ExternalContent.
        /// </summary>
        public ManageLinksVm(ProjectFolder externalContent)
        {
            if (externalContent.FolderRole != FolderRole.ExternalContent)
            {
                return;
            }

            InitCommands();

            Subject = externalContent.Name;
            LinkVersions = new List<LinkSetVm>();

            var linksets = externalContent.Items.GetVersionsHeads();

            foreach (var ls in linksets)
            {
                var allVersions = ls.GetAllVersions();
                if (allVersions.Count >= 2)
                {
                    var lsvm = new LinkSetVm
                    {
                        Name = ls.Name,
                        ManageLinksVm = this,
                        AllVersions = allVersions,
                        Head = allVersions.FirstOrDefault(pi => string.IsNullOrEmpty(pi.Version)),
                        InitiallySelectedVersion = allVersions.FirstOrDefault(pi => pi.IsActive),
                    };
                    lsvm.SelectedVersion = lsvm.InitiallySelectedVersion;
                    LinkVersions.Add(lsvm);
                }
            }

            UpdateAffectedArea();
        }
        #endregion

        /// <summary>
        /// Runs at the end of each constructor, when every SelectedVersion still equals
        /// InitiallySelectedVersion. Masters are looked up through the project of the first
        /// version's parent folder. With no link sets, both lists stay null, and the string
        /// properties render that as empty.
        /// </summary>
        private void UpdateAffectedArea()
        {
            var workingVersions = LinkVersions.Select(lv => lv.SelectedVersion).ToList();
            if (workingVersions.Any())
            {
                MastersCouldBeAffected =
                    workingVersions.First().ParentFolder.Project.GetMasterProjects(workingVersions)
                        .Select(itm => itm.Name)
                        .ToList();
                LocaionsCouldBeAffected =
                    workingVersions.Select(i => i.ParentFolder)
                        .Distinct()
                        .Select(itm => itm.Name)
                        .ToList();
            }

        }

        public List<string> MastersCouldBeAffected { get; set; }

        /// <summary>
        /// For example, the list A, B, C becomes "A, B, C"; a single entry is returned unchanged.
        /// </summary>
        public string MastersCouldBeAffectedString
        {
            get
            {
                return MastersCouldBeAffected == null || !MastersCouldBeAffected.Any()
                    ? ""
                    : MastersCouldBeAffected.Aggregate((a, b) => a + ", " + b);
            }
        }
        public List<string> LocaionsCouldBeAffected { get; set; }

        public string LocaionsCouldBeAffectedString
        {
            get
            {
                return LocaionsCouldBeAffected == null || !LocaionsCouldBeAffected.Any()
                    ? ""
                    : LocaionsCouldBeAffected.Aggregate((a, b) => a + ", " + b);
            }
        }

        public List<LinkSetVm> LinkVersions { get; private set; }
        public List<LinkSetVm> SelectedLinkVersions { get; set; }

        public string Subject { get; private set; }

        public string Title
        {
            get { return LocalizedStrings.RefVersionsManager; }
        }

        /// <summary>
        /// Returns true only when the versions were switched. It returns false, with nothing
        /// activated, if no set changed, the user answers No to either prompt, or CanSwitchVersion
        /// rejects the targets.
        /// </summary>
        public bool ApplyChanges(IProjectHolder ph, bool askConfirmation = true)
        {
            var itms = LinkVersions.Where(lv => lv.IsVersionChanged).ToList();
            if (!itms.Any()) return false;
            var attachpairs = new List<Attachment>();
            foreach (var itm in itms.Select(ci => ci.SelectedVersion))
            {
                attachpairs.AddRange(itm.GetAttachmentsAffectedByVersionSwitchTo());
            }

            // AffectedMasters is assigned before the prompt, so it stays filled even when the user
            // declines.
            this.AffectedMasters = attachpairs.Select(att => att.MasterObject).Distinct().Cast<ProjectItem>().ToList();

            if (askConfirmation)
            {
                var message = string.Join("\n\r", this.AffectedMasters.Select(m => m.Name));

                if (Ump.Provider.MsgBox(string.Format(LocalizedStrings.LinkVersionsFor0WillbeChanged, message),
                    LocalizedStrings.ManageLinksVm_ApplyChanges_Confirmation,
                    System.Windows.MessageBoxButton.YesNo,
                    System.Windows.MessageBoxImage.Question) == System.Windows.MessageBoxResult.No)
                {
                    return false;
                }
            }

            var targetVersions = itms.Where(ci => ci.IsVersionChanged).Select(ci => ci.SelectedVersion).ToList();

            if (!targetVersions.CanSwitchVersion(ph.LinkReloader))
            {
                return false;
            }


            // The query is deferred, so Any and the message below each enumerate it and call
            // GetUsagesInActiveDocumentsCount again.
            var multipleLinkedActiveItems = itms.Where(ci => ci.IsVersionChanged)
                .Select(ci => ci.SelectedVersion)
                .Where(itm => ph.LinkReloader.GetUsagesInActiveDocumentsCount(itm) > 1);

            if (multipleLinkedActiveItems.Any())
            {
                var message = multipleLinkedActiveItems.Select(m => m.Name).Aggregate((a, b) => a + "\n\r" + b);
                if (Ump.Provider.MsgBox(string.Format(LocalizedStrings.References0LinkedToMoreThanOneOpened, message),
                    LocalizedStrings.ItemNodeViewModel_SetAsActiveCmdExecute_Confirmation,
                    System.Windows.MessageBoxButton.YesNo,
                    System.Windows.MessageBoxImage.Question) == System.Windows.MessageBoxResult.No)
                {
                    return false;
                }
            }
            
            // Each changed set's chosen version is made active before any links are reloaded.
            itms.ForEach(ci => { ph.ProjectDocument.SetAsActiveVersion(ci.SelectedVersion, true); });

            // Locations come from each changed set's Head parent folder, with duplicates removed.
            AffectedLocations = itms.Select(ci => ci.Head.ParentFolder).Distinct().ToList();

            // The reload is skipped when no attachments were affected by the switch.
            if (attachpairs.Any())
            {
                ph.LinkReloader.ReloadLinks(attachpairs);
            } 
            return true;
        }

        public List<ProjectItem> AffectedMasters { get; set; }
        public List<ProjectFolder> AffectedLocations { get; set; }
    }
}
