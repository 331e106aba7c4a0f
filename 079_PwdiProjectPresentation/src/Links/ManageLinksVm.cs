/*
 * Builds a view model that lists linked items having two or more versions, lets the user pick a
 * version for each, and applies those picks. Each constructor fills LinkVersions, either from the
 * attachments of an item in a working folder or from the version heads of an external content
 * folder. Every entry starts with its active version selected, and the constructor then
 * precomputes the affected master and folder names. Two commands act on WorkingLinksScope and
 * refresh each other's enabled state. ApplyChanges confirms with the user, checks through the
 * project holder's link reloader, activates the chosen versions and reloads the affected
 * attachments.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using PwdiProject;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.ProjectPresentation;
using PwdiProjectPresentation.Utils;
using ProjectWise.Integrations.Common.Utils;

namespace PwdiProjectPresentation.Links
{
    public class ManageLinksVm: PropertyObservable
    {
        public RelayCommand SwitchToActiveCmd { get; set; }
        public RelayCommand ResetChangesCmd { get; set; }

        /// <summary>
        /// Runs only when a constructor's guard passes, so on an early return both commands stay
        /// null.
        /// </summary>
        private void InitCommands()
        {
            SwitchToActiveCmd = new RelayCommand(SwitchToActiveCmdCanExecute, SwitchToActiveCmdExecute);
            ResetChangesCmd= new RelayCommand(ResetChangesCmdCanExecute, ResetChangesCmdExecute);
        }
        /// <summary>
        /// Falls back to every entry when nothing is selected. For example, with no rows selected,
        /// reset and switch act on the whole LinkVersions list.
        /// </summary>
        public List<LinkSetVm> WorkingLinksScope => (SelectedLinkVersions == null || !SelectedLinkVersions.Any()) 
            ? LinkVersions : SelectedLinkVersions;
        /// <summary>
        /// Points each entry in scope at its Head. Both commands are then re-evaluated because both
        /// CanExecute checks read SelectedVersion.
        /// </summary>
        public void SwitchToActiveCmdExecute(object parameter)
        {
            WorkingLinksScope.ForEach(lv => lv.SelectedVersion = lv.Head);
            SwitchToActiveCmd.RaiseCanExecuteChanged();
            ResetChangesCmd.RaiseCanExecuteChanged();
        }
        /// <summary>
        /// Enabled while at least one entry in scope differs from the version it was loaded with.
        /// </summary>
        public bool ResetChangesCmdCanExecute(object parameter)
        {
            return WorkingLinksScope.Any(lv => lv.InitiallySelectedVersion != lv.SelectedVersion);
        }
        public void ResetChangesCmdExecute(object parameter)
        {
            WorkingLinksScope.ForEach(lv => lv.SelectedVersion = lv.InitiallySelectedVersion);
            SwitchToActiveCmd.RaiseCanExecuteChanged();
            ResetChangesCmd.RaiseCanExecuteChanged();
        }
        /// <summary>
        /// Unlike reset, this needs an explicit selection: a null or empty SelectedLinkVersions
        /// disables it even though WorkingLinksScope would fall back to all entries.
        /// </summary>
        public bool SwitchToActiveCmdCanExecute(object parameter)
        {
            return SelectedLinkVersions != null && SelectedLinkVersions.Any(lv => lv.Head != lv.SelectedVersion);
        }

        /// <summary>
        /// If the item has no parent folder, or the folder is not a working folder, the constructor
        /// returns before anything is set, leaving Subject, LinkVersions and the commands null.
        /// </summary>
        public ManageLinksVm(ProjectItem wipItem)
        {
            if (wipItem.ParentFolder == null || wipItem.ParentFolder.FolderRole != FolderRole.WorkingFolder)
                return;

            InitCommands();
            Subject = wipItem.Name;
            LinkVersions = new List<LinkSetVm>();

            // only AT for Wip items
            foreach (var at in wipItem.Attachments.Where(at => at.ProjectItem != null && at.ProjectItem.IsPwMapped))
            {
                var versions = at.ProjectItem.GetAllVersions();
                // An item with fewer than two versions has nothing to switch to, so it gets no
                // entry.
                if (versions.Count < 2) 
                    continue;
                // Head is the first version whose Version string is null or empty, and
                // InitiallySelectedVersion is the first active one. Either can be null when no
                // version matches.
                var lnkVer = new LinkSetVm
                {
                    Name = at.Name,
                    ManageLinksVm = this,
                    AllVersions = versions,
                    Head = versions.FirstOrDefault(pi => string.IsNullOrEmpty(pi.Version)),
                    InitiallySelectedVersion = versions.FirstOrDefault(pi => pi.IsActive)
                };
                // Starting the selection at the initial version keeps the reset command disabled
                // until the user changes something.
                lnkVer.SelectedVersion = lnkVer.InitiallySelectedVersion;
                LinkVersions.Add(lnkVer);
            }
            UpdateAffectedArea();
        }
        public ManageLinksVm(ProjectFolder externalContent)
        {
            // Any folder role other than external content leaves the object uninitialised, as in
            // the item constructor.
            if (externalContent.FolderRole != FolderRole.ExternalContent)
                return;

            InitCommands();
            Subject = externalContent.Name;
            LinkVersions = new List<LinkSetVm>();

            // Each head returned here is expanded into its full version list below.
            var versionsHeads 
                = externalContent.Items.GetVersionsHeads();
            foreach (var head in versionsHeads)
            {
                var versions = head.GetAllVersions();
                if (versions.Count < 2) 
                    continue;
                var lnkVer = new LinkSetVm
                {
                    Name = head.Name,
                    ManageLinksVm = this,
                    AllVersions = versions,
                    Head = versions.FirstOrDefault(pi => string.IsNullOrEmpty(pi.Version)),
                    InitiallySelectedVersion = versions.FirstOrDefault(pi => pi.IsActive)
                };
                lnkVer.SelectedVersion = lnkVer.InitiallySelectedVersion;
                LinkVersions.Add(lnkVer);
            }
            UpdateAffectedArea();
        }
        /// <summary>
        /// Master projects are looked up through the project of the first selected version's
        /// folder, for all selections at once. Folder names are de-duplicated. With no entries,
        /// both lists stay null.
        /// </summary>
        private void UpdateAffectedArea()
        {
            var affectedVersions
                = LinkVersions.Select(lv => lv.SelectedVersion).ToList();
            if (affectedVersions.Any())
            {
                MastersCouldBeAffected 
                    = affectedVersions.First().ParentFolder.Project.GetMasterProjects(affectedVersions).Select(itm => itm.Name).ToList();
                LocaionsCouldBeAffected 
                    = affectedVersions.Select(i => i.ParentFolder)
                        .Distinct()
                        .Select(itm => itm.Name)
                        .ToList();
            }
        }
        public List<string> MastersCouldBeAffected { get; set; }
        public string MastersCouldBeAffectedString
        {
            get
            {
                // Joins names with ", ", so ["A","B"] gives "A, B", while null or empty gives "".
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
                // Same joining rule as the masters string, applied to the folder names.
                return LocaionsCouldBeAffected == null || !LocaionsCouldBeAffected.Any()
                    ? ""
                    : LocaionsCouldBeAffected.Aggregate((a, b) => a + ", " + b);
            }
        }

        /// <summary>
        /// AT or REF collection
        /// </summary>
        public List<LinkSetVm> LinkVersions { get; private set; }

        public List<LinkSetVm> SelectedLinkVersions { get; set; }

        /// <summary>
        /// Master item name
        /// </summary>
        public string Subject { get; private set; }

        /// <summary>
        /// Window Title
        /// </summary>
        public string Title => LocalizedStrings.RefVersionsManager;

        /// <summary>
        /// Implement all chagned selections
        /// </summary>
        /// <param name="ph">Project holder</param>
        /// <returns>true if any changes were actually applied, false otherwize</returns>
        public bool ApplyChanges(IProjectHolder ph, bool askConfirmation = true)
        {
            // Only entries whose selection differs from the loaded one are applied; with none,
            // nothing happens and false is returned.
            var selected = LinkVersions
                .Where(lv => lv.IsVersionChanged)
                .ToList();
            if (!selected.Any())
                return false;
            
            // Affected attachments are gathered before any prompt so the dialog can name the
            // distinct master objects that own them.
            var affectedAt = new List<Attachment>();
            foreach (var change in selected.Select(ci => ci.SelectedVersion))
            {
                affectedAt.AddRange(change.GetAttachmentsAffectedByVersionSwitchTo());
            }
            // get distinct master objects
            AffectedMasters = affectedAt.Select(att => att.MasterObject)
                .Distinct()
                .Cast<PwdiProject.ProjectItem>()
                .ToList();

            if (askConfirmation)
            {
                // Each master name goes on its own line; answering No aborts before any version
                // changes.
                var stringWithMasters= string.Join("\n\r", AffectedMasters.Select(m => m.Name));
                var resQuestion = Messages.Ump.Provider.MsgBox(
                    string.Format(
                        LocalizedStrings.LinkVersionsFor0WillbeChanged,
                        stringWithMasters),
                        LocalizedStrings.ManageLinksVm_ApplyChanges_Confirmation,
                        MessageBoxButton.YesNo,
                        MessageBoxImage.Question);
                if (resQuestion == MessageBoxResult.No)
                    return false;
            }

            // check if we could change versions for wip docs
            if (!selected.Where(ci => ci.IsVersionChanged)
                .Select(ci => ci.SelectedVersion)
                .ToList()
                .CanSwitchVersion(ph.LinkReloader))
                return false;

            // Picks changed versions used in more than one active document, as counted by the link
            // reloader.
            var changedMoreThanTwice = selected
                .Where(ci => ci.IsVersionChanged)
                .Select(ci => ci.SelectedVersion)
                .Where(itm => ph.LinkReloader.GetUsagesInActiveDocumentsCount(itm) > 1);
            if (changedMoreThanTwice.Any())
            {
                // Any() above guarantees at least one name, so Aggregate has input to join.
                var appName
                    = changedMoreThanTwice.Select(m => m.Name).Aggregate((a, b) => a + "\n\r" + b);
                var resQuestion = Messages.Ump.Provider.MsgBox(
                    string.Format(
                        LocalizedStrings.References0LinkedToMoreThanOneOpened,
                        appName),
                        LocalizedStrings.ItemNodeViewModel_SetAsActiveCmdExecute_Confirmation,
                        MessageBoxButton.YesNo,
                        MessageBoxImage.Question);
                if (resQuestion == MessageBoxResult.No)
                    return false;
            }
            // Active Documents could reload almost all required docs (if host is altered)
            // so will check it before set as Active and 
            // collect affected versions after it to be reloaded
            selected.ToList()
                .ForEach(ci => ph.ProjectDocument.SetAsActiveVersion(ci.SelectedVersion, true));
            // Locations are taken from each changed entry's Head folder, one per distinct folder.
            AffectedLocations = selected.Select(ci => ci.Head.ParentFolder).Distinct().ToList();
            // Links are reloaded only when at least one attachment was affected.
            if(affectedAt.Any())
                ph.LinkReloader.ReloadLinks(affectedAt.ToList());
            // True means versions were set active, not only that changes existed.
            return true; 
        }
        /// <summary>
        /// Filled by ApplyChanges once there is at least one change; null before that.
        /// </summary>
        public List<ProjectItem> AffectedMasters { get; set; }
        public List<PwdiProject.ProjectFolder> AffectedLocations { get; set; }
    }
}
