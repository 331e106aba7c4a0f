/*
 * Wraps a project file together with the document that stores it, which is a ProjectWise document
 * when the id is an odmaid and a ProjectShare document otherwise. It handles check-out, save,
 * reload and the local copies or symbolic links of item files in mapped folders. Both constructors
 * load the project, upgrade older formats and can synchronise folders under a ProjectLocker.
 * BeginUpdate locks and reloads, EndUpdate saves, pushes and unlocks or frees, and Reload
 * refreshes the local copy; each of these reloads raises ProjectReloaded. The
 * _origLocationToMapped map records where each active item's file was copied or linked;
 * InitialiseDocumentMapping fills it, ClearDocumentMapping drops it, and GetMappedPath and
 * SetAsActiveVersion keep it current.
 */
using DmsApi.Interfaces;
using DmsApi.Storage;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.ConnectClient;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.ProjectStorage;
using PwdiProjectPresentation.Utils;
using PwdiProjectPresentationDms;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Windows;
using DmsApi;

namespace SolriLia
{
    public class ProjectDocument
    {
        /// <summary>
        /// Document id; assigning a different value through the Odmaid setter discards the cached
        /// _document so that the next Document access builds a new one.
        /// </summary>
        private string _odmaid;
        private IProjectDocument _document;            //class for working with ddocuments
        private Project _project;                                       //project itself
        /// <summary>
        /// Maps a ProjectItem Id to the path of its copy or link in the parent folder's mapped
        /// local folder. Null means the mapping is cleared: AddItemMapping and RemoveItemMapping
        /// then do nothing. IsItemMapped expects it to be non-null, and its callers create or check
        /// it first.
        /// </summary>
        private Dictionary<Guid, string> _origLocationToMapped;

        /// <summary>
        /// Document odmaid
        /// </summary>
        [Browsable(false)]
        public string Odmaid
        {
            get
            {
                return _odmaid;
            }
            private set
            {
                // Reassigning the same id keeps the cached document and its mapping.
                if (_odmaid == value)
                    return;
                _odmaid = value;
                // Forces the Document getter to rebuild the document, and with it the item
                // mapping, for the new id.
                _document = null;
            }
        }

        /// <summary>
        /// Last time when project content was refreshed from server
        /// </summary>
        public DateTime LastTimeReloaded { get; private set; }

        /// <summary>
        /// Indicates that the document is connected to its datasource
        /// </summary>
        public bool IsConnected
        {
            get
            {
                // Ids that are not odmaids have no DMS connection to check, so they always count
                // as connected.
                if (!_odmaid.IsOdmaid())
                    return true; ;

                // Connected only when the DMS has a connection serving this document and that
                // connection is logged in.
                var connection = Dms.Provider.GetConnectionByDocument(_odmaid);

                return connection != null && connection.IsLoggedIn;
            }
        }

        /// <summary>
        /// Hosting is decided purely by the form of the id, not by any connection state.
        /// </summary>
        public bool IsProjectWiseHosted => Odmaid.IsOdmaid();

        /// <summary>
        /// Indicates that project was deleted from the PW.
        /// </summary>
        public bool IsDeleted { get; private set; }

        /// <summary>
        /// Raised after BeginUpdate, after Reload, and after EndUpdate when it frees the document,
        /// with the objects returned by Project.Load.
        /// </summary>
        public event EventHandler<ProjectReloadedEventArgs> ProjectReloaded;

        /// <summary>
        /// Document object providing working with actual ddocument data/metadata (lock, create,update,unlock)
        /// </summary>
        [Browsable(false)]
        public IProjectDocument Document
        {
            get
            {
                // Filled by the read-only open below but not read afterwards.
                string errorStr = null;

                // Built lazily and cached until Odmaid changes. Every build also reruns
                // InitialiseDocumentMapping, so the first access to Document rebuilds the item
                // mapping as a side effect.
                if (_document == null)
                {
                    if (IsProjectWiseHosted)
                    {
                        // Without a live connection the document is opened read-only first, so
                        // that the DMS document can then be built from the odmaid. The error text
                        // and the read-only-ignored flag are not checked.
                        if (!IsConnected)
                        {
                            var readOnlyRqustedIgnored = true;
                            Dms.Provider.Document.Open(_odmaid, OpenDocumentMode.ReadOnly, out errorStr, out readOnlyRqustedIgnored);
                        }
                        _document = new PwProjectDocument(DmsDocument.FromOdmaid(Dms.Provider, _odmaid));
                    }
                    else
                    {
                        _document = new ProjectShareDocument(_odmaid, null);
                    }

                    // A missing document while connected marks the project as deleted; Reload then
                    // returns NotFound without touching the document.
                    if (_document == null && IsConnected)
                    {
                        IsDeleted = true;
                        return _document;
                    }

                    // A failed mapping is only reported as a warning; the document is still cached
                    // and returned.
                    if (!InitialiseDocumentMapping(false))
                        Ump.Provider.WriteWarning(LocalizedStrings.ProjectDocument_Document_Failed_to_initialise_mapping, true);
                }

                return _document;
            }
        }

        public string DocumentPath
        {
            get
            {
                // Uses the document moniker when no explicit path is stored; reading this property
                // can therefore build the Document and its mapping.
                return _documentPath == null && Document != null ? Document.Moniker : _documentPath;
            }
        }

        private string _documentPath;


        /// <summary>
        /// Constructor for creation from both ddocument and in-file description
        /// </summary>
        /// <param name="document"></param>
        internal ProjectDocument(IProjectDocument document)
        {
            // Project must be assigned before UpgradeProject, SyncWIPItems and
            // InitialiseDocumentMapping, since all of them read Project.
            Odmaid = document.ID;
            Project proj = new Project(document.ApplicationFilePath);   //unmapped version
            proj.Load();

            // The setter may rename the project after its file name, for example "Alpha.v2.pwp"
            // gives "Alpha".
            Project = proj;

            // UpgradeProject may lock and unlock the document; CheckedOut is set afterwards from
            // document.Locked, so it reflects the document's own lock state.
            UpgradeProject();

            // Refreshes names, versions and repository paths of PW-mapped items in working folders
            // and saves the project.
            SyncWIPItems();        //updatePWDI project files to WIP item changes from first file upload to a storage
            // Mapping is built with errors shown to the user.
            InitialiseDocumentMapping();       //required if documents are mapped

            CheckedOut = document.Locked;

            // If sync-on-open is enabled but no folder other than working and virtual folders has
            // a linked path, the user is told there is nothing to synchronise and construction
            // ends here.
            if (this.Project.SynchronizeFoldersonProjectOpen)
            {
                if (Project.Folders.Where(c => c.FolderRole != FolderRole.WorkingFolder && c.FolderRole != FolderRole.VirtualFolders && !string.IsNullOrEmpty(c.LinkedPath)).Count() == 0)
                {
                    Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_SynchoniseNoFolders, LocalizedStrings.FolderNodeViewModel_SynchroniseCmdExecute_Synchonise, MessageBoxButton.OK, MessageBoxImage.Hand);
                    return;
                }
            }

            if (Project.SynchronizeFoldersonProjectOpen && Project.Folders.Any())
            {
                // Synchronisation runs without asking when no non-working folder is PW or
                // ProjectShare mapped; otherwise it runs only if the user answers Yes. The session
                // id and check text are passed to the message box.
                if (Project.Folders.Where(c => c.FolderRole != FolderRole.WorkingFolder && (c.IsPwMapped || c.IsProjectShareMapped)).Count() == 0
                        || Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_SynchoniseFoldersQuestion, CmdSessionIds.ProjSyncMsgSessionId,
                                        LocalizedStrings.Synchronize_folders_session_ChkText,
                                        LocalizedStrings.FolderNodeViewModel_SynchroniseCmdExecute_Synchonise, MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                {

                    // The project must be locked for synchronisation; if the locker cannot lock
                    // it, an error is written and nothing is synchronised.
                    using (var pLocker = new ProjectLocker(this))
                    {
                        if (!pLocker.Locked)
                        {
                            Ump.Provider.WriteError(LocalizedStrings.ProjectDocument_Synchronize_Cannot_Lock_Project_Sync, true);
                            return;
                        }

                        SynchronizeFolders(this.Project.Folders);
                        // NeedUpdate is set only after SynchronizeFolders has completed, before
                        // the locker is disposed at the end of the using block.
                        pLocker.NeedUpdate = true;
                    }
                }
            }
        }


        /// <summary>
        /// Constructor for creation from only file (no "in-file" description, documentProvider)
        /// </summary>
        /// <param name="pid"></param>
        internal ProjectDocument(ProjectId pid)
        {
            // The name from pid is assigned after the Project setter has run, so it replaces the
            // name derived from the file. It stays unless the project is assigned again or
            // reloaded.
            Odmaid = pid.Odmaid;
            Project proj = new Project(pid.Path); //unmapped version
            proj.Load();
            proj.Name = pid.Name;
            Project = proj;

            UpgradeProject();

            // This path neither runs SyncWIPItems nor builds the mapping directly. The mapping is
            // built on the first Document access, for example in Reload or in UpgradeProject's
            // BeginUpdate.
            CheckedOut = false;


            // Pulls the server copy and reloads the project when the project asks for an update on
            // open; Reload(true) allows login.
            if (proj.UpdateProjectOnOpen)
            {
                Reload(true);
            }

            // Same sync-on-open rules as the document-based constructor: an early return when
            // there are no linked folders, otherwise a Yes/No question, then a locked
            // synchronisation.
            if (this.Project.SynchronizeFoldersonProjectOpen)
            {
                if (Project.Folders.Where(c => c.FolderRole != FolderRole.WorkingFolder && c.FolderRole != FolderRole.VirtualFolders && !string.IsNullOrEmpty(c.LinkedPath)).Count() == 0)
                {
                    Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_SynchoniseNoFolders, LocalizedStrings.FolderNodeViewModel_SynchroniseCmdExecute_Synchonise, MessageBoxButton.OK, MessageBoxImage.Hand);
                    return;
                }
            }

            if (Project.SynchronizeFoldersonProjectOpen && Project.Folders.Any())
            {
                if (Project.Folders.Where(c => c.FolderRole != FolderRole.WorkingFolder && (c.IsPwMapped || c.IsProjectShareMapped)).Count() == 0
                        || Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_SynchoniseFoldersQuestion, CmdSessionIds.ProjSyncMsgSessionId,
                                        LocalizedStrings.Synchronize_folders_session_ChkText,
                                        LocalizedStrings.FolderNodeViewModel_SynchroniseCmdExecute_Synchonise, MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                {

                    using (var pLocker = new ProjectLocker(this))
                    {
                        if (!pLocker.Locked)
                        {
                            Ump.Provider.WriteError(LocalizedStrings.ProjectDocument_Synchronize_Cannot_Lock_Project_Sync, true);
                            return;
                        }

                        SynchronizeFolders(this.Project.Folders);
                        pLocker.NeedUpdate = true;
                    }
                }
            }
        }

        /// <summary>
        /// Refreshes the names of the items in all working folders
        /// </summary>
        public void SyncWIPItems() //sync all items in all WIP folders
        {
            // Only working folders are visited; items are refreshed one by one and the project is
            // saved once at the end.
            foreach (ProjectFolder wfolder in Project.Folders.Where(fol => fol.FolderRole == FolderRole.WorkingFolder))
            {
                WipFoldersNameRefresh(wfolder);
            }

            Project.Save();
        }

        /// <summary>
        /// Items that are not PW-mapped are skipped, because their names come from the DMS.
        /// </summary>
        private void WipFoldersNameRefresh(ProjectFolder wFolder)
        {
            foreach (ProjectItem item in wFolder.Items)
            {
                if (!item.IsPwMapped)
                    continue;

                WipItemsNameRefresh(item);
            }
        }

        /// <summary>
        /// A folder that is not a working folder is ignored, and nothing is saved.
        /// </summary>
        public void SyncWIPItems(ProjectFolder wFolder) //sync a single WIP folder.
        {
            if (wFolder.FolderRole != FolderRole.WorkingFolder)
                return;

            WipFoldersNameRefresh(wFolder);

            Project.Save();
        }

        /// <summary>
        /// Reads the name, version, file name and moniker from the DMS by repository id. An empty
        /// name leaves the item untouched. If any call throws, a message box names the item, and
        /// the fields already assigned before the failure keep their new values.
        /// </summary>
        private void WipItemsNameRefresh(ProjectItem wItem)
        {
            if (wItem.IsPwMapped)
            {
                try
                {
                    string name = Dms.Provider.DocumentInfo.GetName(wItem.Document.RepositoryId);
                    if (string.IsNullOrEmpty(name))
                        return;

                    wItem.Name = name;
                    wItem.DmsVersion = Dms.Provider.DocumentInfo.GetVersion(wItem.Document.RepositoryId);

                    wItem.Document.OriginalName = Path.GetFileName(Dms.Provider.DocumentInfo.GetFileName(wItem.Document.RepositoryId));
                    wItem.Document.RepositoryPath = Dms.Provider.DocumentInfo.GetMoniker(wItem.Document.RepositoryId);
                }
                catch
                {
                    Ump.Provider.MsgBox(String.Format(LocalizedStrings.ItemNodeViewModel_DocumentPropertiesCmdExecute_The_file_is_not_existing, wItem.Name), LocalizedStrings.UpdateProjectItem, MessageBoxButton.OK, MessageBoxImage.Hand);
                }
            }
        }

        public void SyncWIPItem(ProjectItem wItem) //sync a single WIP item.
        {
            // Only PW-mapped items whose parent is a working folder are refreshed and saved; any
            // other item returns without saving.
            if (wItem.ParentFolder.FolderRole != FolderRole.WorkingFolder || !wItem.IsPwMapped)
                return;

            WipItemsNameRefresh(wItem);

            Project.Save();
        }


        /// <summary>
        /// A project already at "0.95" is left alone. Any other version that parses as an
        /// invariant-culture number is locked, possibly migrated, saved and unlocked. For example
        /// "0.9" parses to 0.9, which is below 0.95, so attribute sources are created; "1.0" is
        /// only saved. A version that does not parse skips the whole upgrade.
        /// </summary>
        private void UpgradeProject()
        {
            if (Project.LoadedVersion == "0.95")
                return;

            double loadedVersion;
            double Version95;
            if (
            double.TryParse(Project.LoadedVersion, NumberStyles.Any, CultureInfo.InvariantCulture, out loadedVersion) &&
            double.TryParse("0.95", NumberStyles.Any, CultureInfo.InvariantCulture, out Version95)
            )
            {
                var beginResult = BeginUpdate();
                // A failed lock is only written as an error; the upgrade steps below still run.
                if (beginResult != HttpStatusCode.OK)
                {
                    Ump.Provider.WriteError(String.Format(LocalizedStrings.CannotUpgradeProject0Because1, Name, ErrorUtils.ToErrorDescription(beginResult, LocalizedStrings.Project)), true);
                }

                if (loadedVersion < 0.95) //move project settings to 1 source and 1 "template"
                {
                    ProjectExtenstions.CreateProjectAttributeSources(Project);

                    // Copies the Connect project id and name from the first attribute source that
                    // has one, but only when the project has no Connect id of its own.
                    if (string.IsNullOrEmpty(Project.ConnectProjectId))
                    {
                        var source = Project.ProjectAttributesSources.FirstOrDefault(pas => !string.IsNullOrEmpty(pas.ConnectedProjectId));

                        if (source != null)
                        {
                            Project.ConnectProjectId = source.ConnectedProjectId;
                            Project.ConnectProjectName = source.ConnectedProjectName;
                        }
                    }

                    ProjectExtenstions.SwitchToActiveVersions(this, null, false);
                }

                Project.Save();
                // Saves locally without pushing to the server, then unlocks the document.
                EndUpdate(true, false, true);

            }
        }

        /// <summary>
        /// Walks folders recursively. Virtual folders pass through to their children without being
        /// populated, and working folders are skipped. PW folders are synchronised with errors
        /// visible. ProjectShare folders are populated only when a Connect user is signed in. Any
        /// other folder is filled from local items.
        /// </summary>
        private void SynchronizeFolders(IEnumerable<ProjectFolder> foldersToSync)
        {
            foreach (ProjectFolder pFolder in foldersToSync)
            {
                if (pFolder.FolderRole == FolderRole.VirtualFolders)//get items from children but do not populate items for virtual folders
                {
                    SynchronizeFolders(pFolder.Folders);
                    continue;
                }

                else if (pFolder.FolderRole == FolderRole.WorkingFolder) //handle wip folders separately (no syncronisation)
                    continue;

                if (pFolder.IsPwMapped)
                {
                    SyncFolder(pFolder, true);
                    continue;
                }

                if (pFolder.IsProjectShareMapped) //update against PS
                {
                    if (!string.IsNullOrEmpty(ConnectClient.Instance.CurrentUserName))
                    {
                        Project.PopulateProjectShareItems(pFolder);
                    }
                    continue;
                }

                Project.PopulateLocalItems(pFolder);
            }
        }

        /// <summary>
        /// Project related to the ddocument
        /// </summary>
        [Browsable(false)]
        public Project Project
        {
            get
            {
                return _project;
            }

            // The name is derived from the file name up to its first dot and is set only when it
            // differs from the current name. Name reads _project, so _project must be assigned
            // first.
            private set
            {
                _project = value;
                if (value != null)
                {
                    string projName = Path.GetFileName(_project.ProjectPath).Split('.')[0];
                    if (Name != projName) _project.Name = projName;
                }
            }
        }

        public string Name
        {
            get { return _project.Name; }
        }

        public string Description
        {
            get { return _project.Description; }
        }

        /// <summary>
        /// Checked Out status for release version
        /// </summary>
        public bool CheckedOut { get; private set; }

        /// <summary>
        /// Lock local document (CO for SD)
        /// </summary>
        /// <returns></returns>
        public HttpStatusCode BeginUpdate()
        {
            // Returns NotFound without a document, and OK without relocking when already checked
            // out. After a successful lock, the project is reloaded from its file and the mapping
            // rebuilt, so in-memory state matches the locked document before listeners are
            // notified.
            if (Document == null)
                return HttpStatusCode.NotFound;

            if (CheckedOut)
                return HttpStatusCode.OK; // already locked
            var result = Document.Lock();
            if (result != HttpStatusCode.OK)
                return result; // cannot lock document

            CheckedOut = true;

            var loadedObjects = Project.Load();
            ReinitialiseDocumentMapping();

            if (ProjectReloaded != null)
            {
                ProjectReloaded(this, new ProjectReloadedEventArgs { Objects = loadedObjects, ProjectDocument = this });
            }
            return HttpStatusCode.OK;
        }

        /// <summary>
        /// releases ddocument(ChInSD)
        /// </summary>
        /// <param name="updateProject">save "dirty" state of the project</param>
        /// <param name="updateOnServer">update is required</param>
        /// <returns></returns>
        public HttpStatusCode EndUpdate(bool updateProject, bool updateOnServer = false, bool unlockProject = true)
        {
            HttpStatusCode unlockResult;

            if (!CheckedOut)
                return HttpStatusCode.NotAcceptable;

            // The project is saved only when some update is requested; Project.Save's result
            // decides whether anything is written locally or to the server, and which release path
            // follows.
            bool isPrjUpdated = (updateProject || updateOnServer) && Project.Save();

            if (isPrjUpdated && updateProject)
                Document.SaveLocally();
            if (isPrjUpdated && updateOnServer)
                Document.UpdateServerCopy();

            // With unlockProject false, the document stays locked and CheckedOut stays true.
            if (!unlockProject)
                return HttpStatusCode.OK;

            // After a successful save, the document is unlocked; CheckedOut is cleared only on OK.
            // Update and unlock exceptions are written as errors and their status codes returned,
            // leaving CheckedOut set.
            if (isPrjUpdated)
            {
                try
                {
                    unlockResult = Document.Unlock();
                    if (unlockResult != HttpStatusCode.OK)
                    {
                        Ump.Provider.WriteError(String.Format(LocalizedStrings.FailedToUpdateProject0because1, Name, ErrorUtils.ToErrorDescription(unlockResult, LocalizedStrings.Project)), true);
                    }
                    else
                    {
                        CheckedOut = false;
                    }
                    return unlockResult;
                }
                catch (FailedToUpdateException fe)
                {
                    Ump.Provider.WriteError(String.Format(LocalizedStrings.FailedToUpdateProject0because1, Name, ErrorUtils.ToErrorDescription(fe.RequestResult, LocalizedStrings.Project)), true);
                    return fe.RequestResult;
                }
                catch (FailedToUnlockException fu)
                {
                    Ump.Provider.WriteError(String.Format(LocalizedStrings.FailedToUnlockProject0because1, Name, ErrorUtils.ToErrorDescription(fu.RequestResult, LocalizedStrings.Project)), true);
                    return fu.RequestResult;
                }
            }

            // Reached when nothing was saved. The lock is released with Free, and on OK the local
            // copy is purged and refreshed and the project reloaded from it, so in-memory changes
            // are discarded. The mapping is not rebuilt on this path.
            var freeResult = Document.Free();

            if (freeResult == HttpStatusCode.OK)
            {
                CheckedOut = false;

                Document.Purge();
                Document.UpdateLocalCopy();

                var loadedObjects = Project.Load();

                if (ProjectReloaded != null)
                {
                    ProjectReloaded(this, new ProjectReloadedEventArgs() { Objects = loadedObjects, ProjectDocument = this });
                }
            }

            return freeResult;
        }

        /// <summary>
        /// Reload with reference-cache errors shown to the user.
        /// </summary>
        public HttpStatusCode Reload(bool allowLogin = true)
            => Reload(allowLogin, showReferenceCacheErrors: true);

        /// <summary>
        /// Update CE copy with server actual one and load project content
        /// </summary>
        public HttpStatusCode Reload(bool allowLogin, bool showReferenceCacheErrors)
        {
            using (var l = new ScopesLogger())
            {
                // The timestamp is set before any check, so it moves even when the reload fails or
                // is refused.
                LastTimeReloaded = DateTime.Now;

                // Without login permission, a disconnected document returns Unauthorized rather
                // than prompting.
                if (!allowLogin && !IsConnected)
                    return HttpStatusCode.Unauthorized;

                //if the project was deleted
                if (IsDeleted)
                    return HttpStatusCode.NotFound;

                // Captured before Document is read, because the first read builds the document and
                // its mapping. The mapping is rebuilt below only when it existed before, so it is
                // not built twice.
                var isDocumentInitialized = _document != null;

                //project is not properly connected
                if (Document == null)
                {
                    Ump.Provider.WriteError(String.Format(LocalizedStrings.ProjectDocument_Reload_Failed_to_reload_project___0__, Name), true);
                    return HttpStatusCode.NotFound;
                }

                // Fetches the server copy; a failure status is written together with its
                // description and returned as is.
                var result = Document.UpdateLocalCopy();
                if (result != HttpStatusCode.OK)
                {
                    Ump.Provider.WriteError(String.Format(LocalizedStrings.ProjectDocument_Reload_Failed_to_reload_project___0__, Name) + "\n" +
                                    ErrorUtils.ToErrorDescription(result, LocalizedStrings.ProjectDocument_Reload_Project), true);
                    return result;
                }

                var loadedObjects = Project.Load();

                if (isDocumentInitialized) //not first time here
                {
                    ReinitialiseDocumentMapping(showReferenceCacheErrors);
                }

                if (ProjectReloaded != null)
                {
                    ProjectReloaded(this, new ProjectReloadedEventArgs { Objects = loadedObjects, ProjectDocument = this });
                }

                return result;
            }
        }

        /// <summary>
        /// Save project content into a storage
        /// </summary>
        /// <returns></returns>
        public HttpStatusCode Save()
        {
            using (var l = new ScopesLogger())
            {
                // Saving requires a check-out. The local save result is not checked, and the
                // server update's status is returned.
                if (!CheckedOut)
                    return HttpStatusCode.NotAcceptable;

                Document.SaveLocally();
                var r = Document.UpdateServerCopy();

                return r;
            }
        }


        /// <summary>
        /// Release document resources.
        /// </summary>
        /// <remarks>
        /// Do not call unless you  are shutting down.
        /// </remarks>
        public void Close()
        {
            using (var l = new ScopesLogger())
            {
                // The mapping is cleared first, which deletes links in symbolic-link mode. The
                // document is then closed only when connected.
                ClearDocumentMapping();

                if (IsConnected && Document != null)
                {
                    Document.Close();
                }
            }
        }
        /// <summary>
        /// Same as the four-argument overload with errors visible to the user.
        /// </summary>
        public string GetMappedPath(ProjectItem pi, bool updateDocument, out bool documentUpdated)
        {
            return GetMappedPath(pi, updateDocument, out documentUpdated, true);
        }

        /// <summary>
        /// PW items resolve to their DMS local path, logging in if needed; a missing connection, a
        /// failed login or an empty path returns "". With updateDocument, the latest copy is
        /// fetched without a progress bar and documentUpdated reports it. Other repositories use
        /// the item's own local path and always report documentUpdated as true.
        /// </summary>
        private string GetItemLocalPath(ProjectItem pi, bool updateDocument, out bool documentUpdated)
        {
            documentUpdated = false;

            string realPath;
            var dms = pi.Document.Repository.RepositoryType == RepositoryType.PW;

            if (dms) //PW item
            {
                var odmaId = pi.Document.RepositoryId;
                var connection = Dms.Provider.GetConnectionByDocument(odmaId);
                if (connection == null)
                    return "";

                if (!connection.IsLoggedIn && !connection.Login())
                    return "";

                realPath = Dms.Provider.PathFromOdmaId(odmaId);
                if (string.IsNullOrEmpty(realPath))
                    return "";

                if (updateDocument)
                {
                    string error;
                    documentUpdated = Dms.Provider.Document.UpdateLocalCopy(odmaId, UpdateDocumentFlags.NoProgressBarOnFetch, out error);
                }
            }
            else
            {
                realPath = pi.GetLocalPath(true);
                documentUpdated = true;
            }
            return realPath;
        }

        /// <summary>
        /// This method returns path for the item file in its mapped location, creates it if there is no any
        /// </summary>
        /// <param name="pi"></param>
        /// <param name="updateDocument">update Mapped document if it's necessary (if original attachment was updated)</param>
        /// <param name="documentUpdated">is the Mapped document updated</param>
        /// <returns></returns>
        public string GetMappedPath(ProjectItem pi, bool updateDocument, out bool documentUpdated, bool errorsVisibleForUser = true)
        {
            using (var l = new ScopesLogger())
            {
                documentUpdated = false;

                // Null or inactive items, and items whose source file does not exist, return ""
                // with documentUpdated false.
                if (pi == null)
                    return "";

                if (!pi.IsActive)
                    return "";

                // Creates the map on demand, so a call after ClearDocumentMapping starts a new
                // mapping.
                if (_origLocationToMapped == null)
                    _origLocationToMapped = new Dictionary<Guid, string>();

                var pwLocalPath = GetItemLocalPath(pi, updateDocument, out documentUpdated);
                if (!File.Exists(pwLocalPath))
                    return "";

                //check if the item has already been mapped
                string mappedPath;
                // In symbolic-link mode, a stored path is returned without being checked. In copy
                // mode, a missing copy is recreated and reported as updated, and an existing copy
                // is replaced when its UTC write time differs from the source. Copy errors are
                // written, but the stored path is still returned.
                if (IsItemMapped(pi, out mappedPath)) //already linked
                {
                    if (!Project.UseCopyInsteadSymbolicLink)
                        return mappedPath;

                    if (!File.Exists(mappedPath))
                        documentUpdated = true;
                    try
                    {
                        if (File.Exists(mappedPath))
                        {
                            if (!File.GetLastWriteTimeUtc(pwLocalPath).Equals(File.GetLastWriteTimeUtc(mappedPath)))
                            {
                                if ((File.GetAttributes(mappedPath) & FileAttributes.ReadOnly) != 0)
                                    File.SetAttributes(mappedPath, FileAttributes.ReadOnly ^ File.GetAttributes(mappedPath));

                                File.Delete(mappedPath);
                                File.Copy(pwLocalPath, mappedPath);
                            }
                        }
                        else
                        {
                            var dir = Path.GetDirectoryName(mappedPath);
                            if (!Directory.Exists(dir))
                            {
                                Directory.CreateDirectory(dir);
                            }

                            File.Copy(pwLocalPath, mappedPath);
                        }
                    }
                    catch
                    {
                        Ump.Provider.WriteError(String.Format(LocalizedStrings.ProjectDocument_GetMappedPath_Failed_to_update_document___0___in_mapped_location, pwLocalPath), errorsVisibleForUser);
                    }

                    return mappedPath;
                }

                // Items not yet mapped get a new copy or link, which CreateItemCopy also records
                // in the map.
                return CreateItemCopy(pi, pwLocalPath, errorsVisibleForUser);
            }
        }


        /// <summary>
        /// Returns the mapped path, or null after writing an error. The target is the parent
        /// folder's MappedLocalFolder plus the source file name; for example "D:\cache\plan.dgn"
        /// and "C:\work\maps" give "C:\work\maps\plan.dgn".
        /// </summary>
        private string CreateItemCopy(ProjectItem pitm, string localPath, bool errorsVisibleForUser = true)
        {
            if (localPath == null)
            {
                if (pitm != null && pitm.Name != null)
                {
                    Ump.Provider.WriteError(String.Format(LocalizedStrings.ProjectDocument_CreateItemCopy_Cannot_create_copy_for_item___0__, pitm.Name), errorsVisibleForUser);
                }
                return null;
            }
            var originalFileName = Path.GetFileName(localPath);
            string mappedPath = Path.Combine(pitm.ParentFolder.MappedLocalFolder, originalFileName);
            if (string.IsNullOrEmpty(mappedPath))
            {
                Ump.Provider.WriteError(String.Format(LocalizedStrings.LocalBindDirNotDefinedFor0, localPath), errorsVisibleForUser);
                return null;
            }

            // In link mode, an existing file whose target is null or points to itself is returned
            // as already linked, without being added to the map. Any other existing file is
            // deleted so the link can be recreated.
            if (!Project.UseCopyInsteadSymbolicLink)
            {
                if (File.Exists(mappedPath)) //file exists - is it is a link?
                {
                    var tgtPath = SymbolicLink.GetTarget(mappedPath);
                    if (tgtPath == null || tgtPath.ToLower() == mappedPath.ToLower())  //already linked so no need to create
                        return mappedPath;

                    //it is not - delete file and recreate link
                    try
                    {
                        File.Delete(mappedPath);
                    }
                    catch
                    {
                        Ump.Provider.WriteError(String.Format(LocalizedStrings.ProjectDocument_CreateItemCopy__cannot_update_document_link, mappedPath), errorsVisibleForUser);
                        return null;
                    }
                }
            }

            //if binding file does not exist then it needs to be created. 
            var mappedDir = Path.GetDirectoryName(mappedPath);
            // The mapped directory must be derivable from the target path; it is created below if
            // it does not exist.
            if (string.IsNullOrEmpty(mappedDir))
            {
                Ump.Provider.WriteError(String.Format(LocalizedStrings.LocalBindingDirectory0notvalid, localPath), errorsVisibleForUser);
                return null;
            }

            try
            {
                if (!Directory.Exists(mappedDir))
                {
                    Directory.CreateDirectory(mappedDir);
                }
            }
            catch
            {
                Ump.Provider.WriteError(String.Format(LocalizedStrings.CannotCreateLocalBindDirectory0, mappedDir), errorsVisibleForUser);
                return null;
            }

            // In copy mode, a symbolic link already at the target is removed first. It is refused
            // with an error when it points elsewhere to a path that does not look like a DMS path.
            if (Project.UseCopyInsteadSymbolicLink)
            {

                //if this is a link to not a dms file - remove it first
                var symlinktgt = SymbolicLink.GetTarget(mappedPath);
                if (symlinktgt != null)
                {
                    if ((symlinktgt.ToLower() != mappedPath.ToLower())
                        && (!symlinktgt.LooksLikeDmsPath())) //there is a TFS backup with dms paths
                    {
                        Ump.Provider.WriteError(String.Format(LocalizedStrings.ProjectDocument_CreateItemCopy__is_already_linked_to_other_document, mappedPath), errorsVisibleForUser);
                        return null;
                    }

                    try
                    {
                        File.Delete(mappedPath);
                    }
                    catch
                    {
                        Ump.Provider.WriteError(String.Format(LocalizedStrings.ProjectDocument_CreateItemCopy__cannot_delete_symbolic_link_to_document, mappedPath), errorsVisibleForUser);
                        return null;
                    }
                }


                try
                {
                    // A copy is made when the target is missing, or replaced when the UTC write
                    // times differ; the read-only bit is cleared before the delete.
                    if (File.Exists(mappedPath))
                    {
                        if (!File.GetLastWriteTimeUtc(localPath).Equals(File.GetLastWriteTimeUtc(mappedPath)))
                        {
                            if ((File.GetAttributes(mappedPath) & FileAttributes.ReadOnly) != 0)
                                File.SetAttributes(mappedPath, FileAttributes.ReadOnly ^ File.GetAttributes(mappedPath));

                            File.Delete(mappedPath);
                            File.Copy(localPath, mappedPath);
                        }
                    }
                    else
                        File.Copy(localPath, mappedPath);

                }
                catch
                {
                    Ump.Provider.WriteError(String.Format(LocalizedStrings.ProjectDocument_CreateItemCopy__cannot_update_document, mappedPath), errorsVisibleForUser);
                    return null;
                }
            }
            else if (!SymbolicLink.CreateFileLink(mappedPath, localPath))
            {
                Ump.Provider.WriteError(String.Format(LocalizedStrings.ProjectDocument_CreateItemCopy__cannot_link_document, localPath), errorsVisibleForUser);
                return null;
            }
            // Recorded only while a mapping exists, because AddItemMapping does nothing on a null
            // map.
            AddItemMapping(pitm, mappedPath);
            return mappedPath;
        }

        /// <summary>
        /// Sets Item as active version. All other versions from group become inactive. The versions should not point to the same binder/Project Share folder
        /// </summary>
        /// <param name="pi"></param>
        public IEnumerable<Attachment> SetAsActiveVersion(ProjectItem pi, bool errorsVisibleForUser = false)
        {
            // An already active item changes nothing and returns an empty list. Otherwise the
            // affected attachments are captured before any state changes. The other versions lose
            // their mapped files and are deactivated, this item is activated and mapped with a
            // fresh fetch, and the attachments are switched to its Id.
            if (pi.IsActive)
                return new List<Attachment>();
            var affacted = ProjectExtenstions.GetAttachmentsAffectedByVersionSwitchTo(pi).ToList();

            foreach (ProjectItem otherPi in pi.GetOtherVersions())
            {
                RemoveItemMapping(otherPi);
                otherPi.IsActive = false;
            }

            pi.IsActive = true;

            // Mapping is refreshed only while a mapping exists, so a cleared mapping is not
            // recreated here.
            if (_origLocationToMapped != null)
            {
                bool isMappedDocUpdated;
                string localPath = GetMappedPath(pi, true, out isMappedDocUpdated, errorsVisibleForUser);
                if (!string.IsNullOrEmpty(localPath))
                    AddItemMapping(pi, localPath);
            }

            affacted.ForEach(att => ProjectExtenstions.SwitchToActiveVersion(att, pi.Id));

            return affacted;
        }

        /// <summary>
        /// Sets the item version as the active
        /// </summary>
        /// <param name="pi"></param>
        /// <param name="errorsVisibleForUser"></param>
        /// <returns>false if the action was canceled by user</returns>
        public bool SetAsActiveVersionWithSwitch(ProjectItem pi, out List<Attachment> affectedAttachments, bool errorsVisibleForUser = false)
        {
            // Affected attachments are collected first, to show them in the confirmation.
            affectedAttachments = ProjectExtenstions.GetAttachmentsAffectedByVersionSwitchTo(pi).ToList();

            if (affectedAttachments.Any())
            {
                // Aggregate needs a non-empty sequence, which the Any check guarantees; names are
                // deduplicated and joined with newlines.
                var strings = affectedAttachments
                                .Select(l => l.TargetName)
                                .Distinct()
                                .Aggregate((a, b) => a + "\n " + b);

                var masterObjectsNames = affectedAttachments
                                            .Select(att => att.MasterObject.Name)
                                            .Distinct()
                                            .Aggregate((a, b) => a + "\n" + b);

                // Answering No cancels the switch and returns false. With no affected attachments,
                // the switch happens without asking.
                if (Ump.Provider.MsgBox(String.Format(LocalizedStrings.LinkVersionsFor0WillbeChangedAffected1, strings, masterObjectsNames),
                  LocalizedStrings.ItemNodeViewModel_SetAsActiveCmdExecute_Confirmation, MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.No)
                {
                    return false;
                }
            }

            SetAsActiveVersion(pi, errorsVisibleForUser);
            return true;
        }

        /// <summary>
        /// Populates the ProjectWise mapped folder with items (returns false if the folder cannot be synchronised)
        /// </summary>
        /// <param name="projectFolder"></param>
        /// <returns></returns>
        public bool SyncFolder(ProjectFolder projectFolder, bool errorsVisibleForUser)
        {
            // Returns false for a folder that is not PW mapped, when not checked out, or without a
            // logged-in connection. Otherwise it populates DMS items and copies the folder moniker
            // when the folder is a DMS folder. A still-empty repository path only warns, and the
            // method still returns true.
            if (!projectFolder.IsPwMapped)
                return false;

            if (!CheckedOut)
                return false;

            var folder = projectFolder.GetFolder();

            var connection = Dms.Provider.GetConnectionByFolder(folder.OdmaId);

            if (connection == null)
                return false;


            if (!connection.IsLoggedIn && !connection.Login())
                return false;


            Project.PopulateDmsItems(projectFolder);

            if (!Folder.IsNullOrNotDms(folder))
                projectFolder.MappedRepositoryFolder.RepositoryPath = folder.Moniker;

            if (string.IsNullOrEmpty(projectFolder.MappedRepositoryFolder.RepositoryPath))
            {
                Ump.Provider.WriteWarning(LocalizedStrings.CannotFindBoundFolder, errorsVisibleForUser);
            }

            return true;
        }

        private bool AddItemMapping(ProjectItem pitem, string mappedLocation)
        {
            if (_origLocationToMapped == null)
                return false;

            // Overwrites any earlier location for the same item Id.
            _origLocationToMapped[pitem.Id] = mappedLocation;
            return true;
        }

        /// <summary>
        /// Deletes the item's mapped file, whether copy or link, ignoring delete errors, then drops
        /// its entry; unmapped items are untouched.
        /// </summary>
        private void RemoveItemMapping(ProjectItem pitem)
        {
            if (_origLocationToMapped == null)
                return;

            string syminkPath;

            if (IsItemMapped(pitem, out syminkPath))
            {
                try
                {
                    File.Delete(syminkPath);
                }
                catch { }
                _origLocationToMapped.Remove(pitem.Id);
            }
        }

        private bool IsItemMapped(ProjectItem pitem, out string mappedLocation)
        {
            if (_origLocationToMapped.TryGetValue(pitem.Id, out mappedLocation))
                return true;

            // Absent items report an empty location, not null.
            mappedLocation = "";
            return false;
        }

        private bool InitialiseDocumentMapping(bool showReferenceCacheErrors = true)
        {
            using (var l = new ScopesLogger())
            {
                // A new map replaces the old one without deleting its files;
                // ReinitialiseDocumentMapping clears them first.
                _origLocationToMapped = new Dictionary<Guid, string>();

                var failedToDel = new Dictionary<string, string>();

                // Candidates are PW or ProjectShare mapped items whose parent folder uses a
                // non-empty mapped local folder.
                foreach (var pitem in Project.ItemsFlat.Where(itm => itm.ParentFolder != null && !string.IsNullOrEmpty(itm.ParentFolder.MappedLocalFolder)
                                                                    && itm.ParentFolder.UsesMappedLocalFolder && (itm.IsPwMapped || itm.IsProjectShareMapped)))
                {
                    // Items are skipped when inactive, or when their folder could not be created
                    // earlier in this pass.
                    if (!failedToDel.ContainsKey(pitem.ParentFolder.MappedLocalFolder) && pitem.IsActive &&
                        !string.IsNullOrEmpty(pitem.ParentFolder.MappedLocalFolder))
                    {
                        // No fetch happens here; items whose local source is missing are skipped.
                        var srcPath = GetItemLocalPath(pitem, false, out bool isDocUpd);
                        if (!string.IsNullOrEmpty(srcPath) && File.Exists(srcPath))
                        {
                            string mapPath;

                            // A second item already holding this Id in the map is only warned
                            // about and skipped.
                            if (IsItemMapped(pitem, out mapPath))
                            {
                                Ump.Provider.WriteWarning(String.Format(LocalizedStrings.ProjectDocument_InitialiseDocumentMapping___0___is_already_linked_to___1__, srcPath, mapPath), showReferenceCacheErrors);
                                continue;
                            }

                            var destFolder = pitem.ParentFolder.MappedLocalFolder;
                            try
                            {
                                if (!Directory.Exists(destFolder))
                                {
                                    Directory.CreateDirectory(destFolder);
                                }
                            }
                            catch
                            {
                                Ump.Provider.WriteError(String.Format(LocalizedStrings.ProjectDocument_CreateItemCopy__cannot_create_dest_folder, destFolder), showReferenceCacheErrors);
                                // Remembers the failed folder so that its remaining items are
                                // skipped instead of retrying creation for each one.
                                failedToDel.Add(destFolder, destFolder);
                                continue;
                            }

                            // Errors from creating the copy use CreateItemCopy's default
                            // visibility, not showReferenceCacheErrors.
                            CreateItemCopy(pitem, srcPath);
                        }
                    }
                }

                return true;
            }
        }

        /// <summary>
        /// Returns false when there is no mapping. In symbolic-link mode, each mapped link is
        /// deleted, ignoring errors; copies made in copy mode are left on disk. The map is then set
        /// to null.
        /// </summary>
        private bool ClearDocumentMapping()
        {
            using (var l = new ScopesLogger())
            {

                if (_origLocationToMapped == null)
                    return false;

                if (!Project.UseCopyInsteadSymbolicLink)
                {
                    foreach (var loc in _origLocationToMapped.Values)
                    {
                        try
                        {
                            File.Delete(loc);
                        }
                        catch
                        {
                        }
                    }
                }

                _origLocationToMapped = null;

                return true;
            }
        }

        /// <summary>
        /// Rebuild with reference-cache errors shown to the user.
        /// </summary>
        public bool ReinitialiseDocumentMapping()
            => ReinitialiseDocumentMapping(showReferenceCacheErrors: true);

        /// <summary>
        /// Is required if the content of mapped folder changed
        /// </summary>
        /// <returns></returns>
        public bool ReinitialiseDocumentMapping(bool showReferenceCacheErrors)
        {
            using (var l = new ScopesLogger())
            {

                // Rebuilds only when a mapping currently exists; with a null map it returns false
                // and builds nothing.
                if (!ClearDocumentMapping())
                    return false;
                return InitialiseDocumentMapping(showReferenceCacheErrors);
            }
        }
    }
}
