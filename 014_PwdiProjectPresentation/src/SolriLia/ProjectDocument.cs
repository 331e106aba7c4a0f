/*
 * Wraps one loaded project file together with the storage document it came from. It also keeps a
 * per-item record of where each active, repository-mapped item has been placed in its folder's
 * local mapped directory, either as a file copy or as a symbolic link. Both constructors load and
 * upgrade the Project, and may then synchronize folders while a ProjectLocker is held. Edits are
 * bracketed by BeginUpdate (lock, reload, remap, raise ProjectReloaded) and EndUpdate (save and
 * unlock, or free, purge and reload). GetMappedPath and CreateItemCopy fill the
 * _origLocationToMapped dictionary, ClearDocumentMapping drops it, and ReinitialiseDocumentMapping
 * rebuilds it.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Windows;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Assets;
using PwdiProjectPresentation.ConnectClient;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.ProjectStorage;
using PwdiProjectPresentation.Serialization;
using PwdiProjectPresentation.Utils;
using Directory = System.IO.Directory;
using File = System.IO.File;
using Path = System.IO.Path;

namespace SolriLia
{
    /// <summary>
    /// Owns one Project instance and a lazily opened IProjectDocument. The identifier Odmaid
    /// decides whether the DMS provider or a ProjectShareDocument backs it.
    /// </summary>
    public class ProjectDocument
    {
        /// <summary>
        /// Identifier of the backing document. Whether it passes IsOdmaid() decides the storage
        /// kind everywhere in this class.
        /// </summary>
        private string _odmaid;
        /// <summary>
        /// Cached storage document. It is null until Document is first read, and is reset whenever
        /// Odmaid changes.
        /// </summary>
        private IProjectDocument _document;

        [Browsable(false)]
        public string Odmaid
        {
            get { return _odmaid; }
            private set
            {
                // Assigning the same value keeps the cached document. A different value drops it,
                // so the next Document read opens the new one.
                if (_odmaid == value) return;

                _odmaid = value;
                _document = null;
            }
        }

        /// <summary>
        /// Set at the start of every Reload call, even when that call then returns early with an
        /// error status.
        /// </summary>
        public DateTime LastTimeReloaded { get; private set; }

        public bool IsConnected
        {
            get
            {
                // For DMS identifiers the result is true only when a connection exists and reports
                // IsLoggedIn; a missing connection gives false. Any other identifier always counts
                // as connected.
                return Odmaid.IsOdmaid() ?
                       PwdiProjectPresentationDms.Dms.Provider.GetConnectionByDocument(_odmaid)?.IsLoggedIn == true // if case we doent know if there is connection or there is no connection we consider project as disconnected since we cant open it anyway
                                           : true; // for projectshare documents always return true since we cannot determine if there is connection
            }
        }

        /// <summary>
        /// Decided by the identifier format alone, with no connection check.
        /// </summary>
        public bool IsProjectWiseHosted => Odmaid.IsOdmaid();
        /// <summary>
        /// Set only by the Document getter. Once it is true, Reload returns NotFound without
        /// touching storage.
        /// </summary>
        public bool IsDeleted { get; private set; }

        /// <summary>
        /// Raised after the Project.Load in BeginUpdate, in the discard path of EndUpdate and in a
        /// successful Reload. It carries the objects that load returned.
        /// </summary>
        public event EventHandler<ProjectReloadedEventArgs> ProjectReloaded;

        [Browsable(false)]
        public IProjectDocument Document
        {
            get
            {
                // Returns the cached instance. The work below runs on first access, or after
                // Odmaid changed.
                if (_document != null) return _document;

                string renameTo = null;
                if (IsProjectWiseHosted)
                {
                    // Without a logged-in connection, the document is first opened read-only
                    // through the provider before it is wrapped. The ref results renameTo and
                    // logged are not read afterwards.
                    if (!IsConnected)
                    {
                        bool logged = true;
                        PwdiProjectPresentationDms.Dms.Provider.Document.Open(Odmaid, DmsApi.OpenDocumentMode.ReadOnly, ref renameTo, ref logged);
                    }

                    _document = new PwProjectDocument(DmsApi.Storage.DmsDocument.FromOdmaid(PwdiProjectPresentationDms.Dms.Provider, Odmaid));
                }
                else
                {
                    // Identifiers that are not DMS identifiers are wrapped directly as a
                    // ProjectShareDocument, with null as the second argument.
                    _document = new ProjectShareDocument(Odmaid, null);
                }

                if (_document == null && IsConnected)
                {
                    IsDeleted = true;
                    return _document;
                }

                // Each freshly opened document rebuilds the item mapping with reference-cache
                // messages hidden. A false result only logs a warning, and the document is still
                // returned.
                if (!InitialiseDocumentMapping(false))
                {
                    Ump.Provider.WriteWarning(LocalizedStrings.ProjectDocument_Document_Failed_to_initialise_mapping);
                }

                return _document;
            }
        }

        public string DocumentPath
        {
            get
            {
                // Falls back to the document's Moniker when no path is stored. Reading Document
                // here can open the storage document as a side effect.
                if (_documentPath == null && Document != null)
                    return Document.Moniker;
                return _documentPath;
            }
        }
        private string _documentPath;

        /// <summary>
        /// Builds from an already opened storage document. It loads the project from the document's
        /// ApplicationFilePath, upgrades it, refreshes WIP item names, builds the item mapping and
        /// copies the document's Locked flag into CheckedOut.
        /// </summary>
        internal ProjectDocument(IProjectDocument document)
        {
            // The argument itself is not cached. _document stays null, so a later Document read
            // opens the storage document again from this ID.
            Odmaid = document.ID;
            {
                PwdiProject.Project proj = new PwdiProject.Project(document.ApplicationFilePath);

                // load project and check if it has a version
                proj.Load();

                Project = proj;
                // UpgradeProject may call BeginUpdate and EndUpdate, which read Document and so
                // depend on Odmaid being set above.
                UpgradeProject();
            }

            // Refreshes WIP item metadata from the DMS and saves the project before the local
            // mapping is built.
            SyncWIPItems();
            // Called with the default argument, so mapping warnings are shown to the user here,
            // unlike the silent call in the Document getter.
            InitialiseDocumentMapping();
            CheckedOut = document.Locked;

            if (Project.SynchronizeFoldersonProjectOpen)
            {
                // Folder synchronization runs inside the locker's using block, and the locker is
                // disposed at its end. NeedUpdate is set only after a sync has run. If locking
                // fails, an error is logged and construction ends with the project loaded but not
                // synchronized.
                using (ProjectLocker locker = new ProjectLocker(this))
                {
                    if (!locker.Locked)
                    {
                        Ump.Provider.WriteError(
                            LocalizedStrings.ProjectDocument_Synchronize_Cannot_Lock_Project_Sync);
                        return;
                    }
                    SynchronizeFolders(Project.Folders);
                    locker.NeedUpdate = true;
                }
            }
        }

        /// <summary>
        /// Builds from a stored project identifier. It loads the file at pid.Path, uses pid.Name as
        /// the name, upgrades the project and starts with CheckedOut false. No mapping is built
        /// directly; it is built when Document is first read, for example by the optional Reload.
        /// </summary>
        internal ProjectDocument(ProjectId pid)
        {
            Odmaid = pid.Odmaid;

            PwdiProject.Project proj = new PwdiProject.Project(pid.Path);
            
            // load project and check if it has a version
            proj.Load();
            // The identifier's name replaces whatever name the loaded file holds.
            proj.Name = pid.Name;

            Project = proj;
            UpgradeProject();
            
            CheckedOut = false;
            // Reload reads Document, which builds the item mapping as a side effect. Reload's
            // status is ignored here.
            if (proj.UpdateProjectOnOpen)
                Reload();
            if (Project.SynchronizeFoldersonProjectOpen)
            {
                using (ProjectLocker locker = new ProjectLocker(this))
                {
                    if (!locker.Locked)
                    {
                        Ump.Provider.WriteError(
                            LocalizedStrings.ProjectDocument_Synchronize_Cannot_Lock_Project_Sync);
                        return;
                    }
                    SynchronizeFolders(Project.Folders);
                    locker.NeedUpdate = true;
                }
            }
        }
        
        /// <summary>
        /// Refreshes the DMS-mapped items of each WIP folder directly in Project.Folders, then
        /// saves the project once, even when nothing changed. Nested folders are not visited.
        /// </summary>
        public void SyncWIPItems()
        {
            foreach (var wFolder in (Project.Folders).Where(fol => fol.FolderRole == FolderRole.WIP))
            {
                WipFoldersNameRefresh(wFolder);
            }
            Project.Save();
        }

        /// <summary>
        /// Only items with IsPwMapped are refreshed; all other items are left as they are.
        /// </summary>
        private void WipFoldersNameRefresh (ProjectFolder wFolder)
        {
            foreach (var wItem in wFolder.Items)
            {
                if (wItem.IsPwMapped)
                {
                    WipItemsNameRefresh(wItem);
                }
            }
        }

        /// <summary>
        /// Single-folder variant. It returns without saving when the folder's role is not WIP.
        /// </summary>
        public void SyncWIPItems(ProjectFolder wFolder)
        {
            if (wFolder.FolderRole != FolderRole.WIP)
                return;
            WipFoldersNameRefresh(wFolder);
            Project.Save();
        }

        /// <summary>
        /// Reads the item's current name, version, file name and moniker from the DMS provider
        /// using its RepositoryId. An empty name ends the refresh with the item unchanged. Any
        /// exception shows a message box saying the file does not exist, and fields assigned before
        /// the failure keep their new values.
        /// </summary>
        private void WipItemsNameRefresh(ProjectItem wItem)
        {
            if (wItem.IsPwMapped)
            {
                try
                {
                    var updatedName = PwdiProjectPresentationDms.Dms.Provider.DocumentInfo.GetName(wItem.Document.RepositoryId);
                    if (string.IsNullOrEmpty(updatedName)) return;
                    wItem.Name = updatedName;
                    wItem.DmsVersion = PwdiProjectPresentationDms.Dms.Provider.DocumentInfo.GetVersion(wItem.Document.RepositoryId);
                    // Only the file-name part of the repository file name is kept as OriginalName.
                    wItem.Document.OriginalName = Path.GetFileName(PwdiProjectPresentationDms.Dms.Provider.DocumentInfo.GetFileName(wItem.Document.RepositoryId));
                    wItem.Document.RepositoryPath = PwdiProjectPresentationDms.Dms.Provider.DocumentInfo.GetMoniker(wItem.Document.RepositoryId);
                }
                catch
                {
                    Ump.Provider.MsgBox(
                    string.Format(LocalizedStrings.ItemNodeViewModel_DocumentPropertiesCmdExecute_The_file_is_not_existing,
                        wItem.Name), LocalizedStrings.UpdateProjectItem);
                }
            }
        }

        /// <summary>
        /// Skips items outside WIP folders and items that are not DMS-mapped; otherwise it
        /// refreshes the item and saves. ParentFolder is read without a null check.
        /// </summary>
        public void SyncWIPItem(ProjectItem wItem)
        {
            var pFolder = wItem.ParentFolder;
            if (pFolder.FolderRole != FolderRole.WIP || !wItem.IsPwMapped)
                return;
            WipItemsNameRefresh(wItem);
            Project.Save();
        }

        /// <summary>
        /// Migrates projects whose LoadedVersion is not the string "0.95". Versions that do not
        /// parse as invariant-culture numbers are left untouched. Parsable ones are checked out,
        /// migrated if older than 0.95, saved, and passed to EndUpdate(true).
        /// </summary>
        private void UpgradeProject()
        {
            // Only the exact string skips the work. "0.950" parses to 0.95, so it is not migrated
            // but still goes through checkout, save and EndUpdate.
            if (Project.LoadedVersion == "0.95") return;

            double loaded, latest;
            if (double.TryParse(Project.LoadedVersion,
                NumberStyles.Any,
                CultureInfo.InvariantCulture,
                out loaded) &&
                double.TryParse("0.95",
                NumberStyles.Any,
                CultureInfo.InvariantCulture,
                out latest))
            {
                // check out project from projectwise so we have rights to modify it
                HttpStatusCode checkoutResult = BeginUpdate();

                // A failed checkout is logged and execution continues. With CheckedOut still
                // false, the EndUpdate call below returns NotAcceptable without saving locally or
                // unlocking.
                if (checkoutResult != HttpStatusCode.OK)
                {
                    Ump.Provider.WriteError(
                        String.Format(LocalizedStrings.CannotUpgradeProject0Because1,
                        Name,
                        checkoutResult.ToErrorDescription(LocalizedStrings.Project)));
                }

                // Example: "0.9" parses to 0.9 < 0.95, so attribute sources are created and
                // versions are switched. "1.0" parses to 1.0 and goes straight to the save.
                if (loaded < 0.95)
                {
                    // we are upgrading from float to datatype
                    Project.CreateProjectAttributeSources();

                    // A project without a connect project ID takes both the ID and the name from
                    // the first attribute source that has a connected project ID.
                    if (string.IsNullOrEmpty(Project.ConnectProjectId))
                    {
                        var pAttSrcWithConnection = Project.ProjectAttributesSources.FirstOrDefault(pas => !string.IsNullOrEmpty(pas.ConnectedProjectId));
                        if (pAttSrcWithConnection != null)
                        {
                            Project.ConnectProjectId = pAttSrcWithConnection.ConnectedProjectId;
                            Project.ConnectProjectName = pAttSrcWithConnection.ConnectedProjectName;
                        }
                    }
                    this.SwitchToActiveVersions(null, false);
                }

                Project.Save();
                EndUpdate(true);
            }
        }

        /// <summary>
        /// Recursive walk over the folders. Unknown-role folders act only as containers whose
        /// subfolders are visited, and WIP folders are skipped. Every other role is populated from
        /// its source: the DMS through SyncFolder, ProjectShare only when ConnectClient has a
        /// current user name, and otherwise the local disk.
        /// </summary>
        private void SynchronizeFolders(IEnumerable<ProjectFolder> foldersToSync)
        {
            foreach (var folder in foldersToSync)
            {
                switch (folder.FolderRole)
                {
                    case FolderRole.Unknown:
                        SynchronizeFolders(folder.Folders);
                        break;

                    case FolderRole.WIP:
                        {
                            break; // Don't sync PW-mapped WIP presentations with PW!!!!
                        }

                    default:
                        if (folder.IsPwMapped)
                        {
                            // SyncFolder changes nothing unless CheckedOut is true, and its result
                            // is ignored here.
                            SyncFolder(folder, true);
                        }
                        else if (folder.IsProjectShareMapped)
                        {
                            // Without a current user name, the folder keeps its present items.
                            if (!string.IsNullOrEmpty(ConnectClient.Instance.CurrentUserName))
                                Project.PopulateProjectShareItems(folder);
                        }
                        else
                        {
                            Project.PopulateLocalItems(folder);
                        }
                        break;
                }
            }
        }

        [Browsable(false)]
        public Project Project
        {
            get { return _project; }
            private set { _project = value; }
        }
        private Project _project;

        public string Name => Project.Name;

        public string Description => Project.Description;

        /// <summary>
        /// Becomes true after a successful Lock in BeginUpdate and false after a successful Unlock
        /// or Free in EndUpdate. The first constructor seeds it from the document's Locked flag,
        /// and Save and EndUpdate refuse to run while it is false.
        /// </summary>
        public bool CheckedOut { get; private set; }

        /// <summary>
        /// Checks out the project by locking the storage document, then reloads the project file,
        /// rebuilds the item mapping and raises ProjectReloaded. A non-OK lock status is returned
        /// unchanged with CheckedOut untouched. NotFound means the document could not be opened.
        /// </summary>
        public HttpStatusCode BeginUpdate()
        {
            if (Document == null)
                return HttpStatusCode.NotFound;

            var result = Document.Lock();
            if (result != HttpStatusCode.OK)
                return result;
            CheckedOut = true;
            // The file is reloaded after the lock, so in-memory edits start from the project as it
            // is read once locked.
            var reloadedObjects = Project.Load();
            ReinitialiseDocumentMapping();
            ProjectReloaded?.Invoke(this, new ProjectReloadedEventArgs { Objects = reloadedObjects, ProjectDocument = this});
            return HttpStatusCode.OK;
        }

        /// <summary>
        /// Finishes an update and returns NotAcceptable when the project is not checked out. After
        /// a successful Project.Save, the local copy is saved and unlocked. Otherwise the lock is
        /// released with Free, local changes are purged, the local copy is refreshed and the
        /// project is reloaded. With unlockProject false it stops after the optional save and keeps
        /// the lock.
        /// </summary>
        public HttpStatusCode EndUpdate(bool updateProject, bool unlockProject = true)
        {
            if (!CheckedOut)
                return HttpStatusCode.NotAcceptable;

            // Project.Save runs only when updateProject is true. False, or a failed save, leads to
            // the Free branch below.
            bool saved = updateProject && Project.Save();
            if (saved)
                Document.SaveLocally();

            // Returns OK whatever the save result was, leaving CheckedOut true so a later
            // EndUpdate call can still release the lock.
            if (!unlockProject)
                return HttpStatusCode.OK;

            if (saved)
            {
                try
                {
                    // Only an OK unlock clears CheckedOut. Other statuses are logged and returned,
                    // and the two exception types are turned into their RequestResult status.
                    var unlockResult = Document.Unlock();
                    if (unlockResult == HttpStatusCode.OK)
                        CheckedOut = false;
                    else
                        Ump.Provider.WriteError(string.Format(LocalizedStrings.FailedToUpdateProject0because1,
                        Name, unlockResult.ToErrorDescription(LocalizedStrings.Project)));
                    return unlockResult;
                }
                catch (FailedToUpdateException ex)
                {
                    Ump.Provider.WriteError(string.Format(LocalizedStrings.FailedToUpdateProject0because1,
                        Name, ex.RequestResult.ToErrorDescription(LocalizedStrings.Project)));
                    return ex.RequestResult;
                }
                catch (FailedToUnlockException ex)
                {
                    Ump.Provider.WriteError(string.Format(LocalizedStrings.FailedToUnlockProject0because1,
                        Name, ex.RequestResult.ToErrorDescription(LocalizedStrings.Project)));
                    return ex.RequestResult;
                }
            }
            else
            {
                // After Free succeeds, Purge and UpdateLocalCopy run before Project.Load, so the
                // reload reads the refreshed local copy rather than the unsaved edits. A failed
                // Free leaves CheckedOut true and returns its status.
                var freeResult = Document.Free();
                if (freeResult == HttpStatusCode.OK)
                {
                    CheckedOut = false;
                    Document.Purge();
                    Document.UpdateLocalCopy();

                    var reloadedObjects = Project.Load();
                    ProjectReloaded?.Invoke(this, new ProjectReloadedEventArgs { Objects = reloadedObjects, ProjectDocument = this });
                }
                return freeResult;
            }
        }

        /// <summary>
        /// Shortcut that always shows reference-cache errors.
        /// </summary>
        public HttpStatusCode Reload(bool allowLogin = true)
        {
            return Reload(allowLogin, true);
        }

        /// <summary>
        /// Refreshes the local copy from storage and reloads the project. Returns Unauthorized when
        /// login is not allowed and there is no connection, and NotFound for deleted or unopenable
        /// documents. On failure it returns the UpdateLocalCopy status; otherwise it returns OK and
        /// raises ProjectReloaded.
        /// </summary>
        public HttpStatusCode Reload(bool allowLogin, bool showReferenceCacheErrors)
        {
            using (var logScope = new ScopesLogger())
            {
                LastTimeReloaded = DateTime.Now;
                if (!allowLogin && !IsConnected)
                    return HttpStatusCode.Unauthorized;

                if (IsDeleted)
                    return HttpStatusCode.NotFound;

                // Captured before Document is read. If the getter opens the document now, it has
                // already built the mapping, so the rebuild below is skipped.
                bool wasNew = _document == null;

                if (Document == null)
                {
                    Ump.Provider.WriteError(string.Format(LocalizedStrings.ProjectDocument_Reload_Failed_to_reload_project___0__, Name));
                    return HttpStatusCode.NotFound;
                }

                var result = Document.UpdateLocalCopy();
                if (result != HttpStatusCode.OK)
                {
                    Ump.Provider.WriteError(
                        string.Format(LocalizedStrings.ProjectDocument_Reload_Failed_to_reload_project___0__, Name)
                        + "\n" + 
                        result.ToErrorDescription(LocalizedStrings.ProjectDocument_Reload_Project));
                    return result;
                }
                var reloadedObjects = Project.Load();
                if (!wasNew)
                {
                    ReinitialiseDocumentMapping(showReferenceCacheErrors);
                }
                ProjectReloaded?.Invoke(this, new ProjectReloadedEventArgs { Objects = reloadedObjects, ProjectDocument = this });
                return result;
            }
        }

        /// <summary>
        /// Writes the local copy, then uploads it, returning the UpdateServerCopy status. It
        /// refuses with NotAcceptable unless checked out. Project.Save is not called here, so
        /// in-memory changes are sent only if already written to the file.
        /// </summary>
        public HttpStatusCode Save()
        {
            using (var logScope = new ScopesLogger())
            {
                if (!CheckedOut)
                    return HttpStatusCode.NotAcceptable;
                Document.SaveLocally();
                return Document.UpdateServerCopy();
            }
        }

        /// <summary>
        /// Clears the mapping first, which deletes link files in link mode. The storage document is
        /// closed only when connected, and reading Document here may open it first if it was never
        /// opened.
        /// </summary>
        public void Close()
        {
            using (var logScope = new ScopesLogger())
            {
                ClearDocumentMapping();

                if (IsConnected)
                {
                    if (Document != null)
                        Document.Close();
                }
            }
        }

        /// <summary>
        /// Overload that keeps errors visible to the user.
        /// </summary>
        public string GetMappedPath(ProjectItem pi, bool updateDocument, out bool documentUpdated)
        {
            return GetMappedPath(pi, updateDocument, out documentUpdated, true);
        }


        /// <summary>
        /// Resolves the file on disk behind an item. A DMS item needs a connection, logging in if
        /// needed, and gives an empty string when there is none, login fails or the provider has no
        /// local path. With updateDocument, its local copy is refreshed as read-only and
        /// documentUpdated reports the result. Any other item uses GetLocalPath(true) and always
        /// counts as updated.
        /// </summary>
        private string GetItemLocalPath(ProjectItem pi, bool updateDocument, out bool documentUpdated)
        {
            documentUpdated = false;
            var isDms = pi.Document.Repository.RepositoryType == RepositoryType.PW;
            string itemLocalPath;
            if (isDms)
            {
                var odmaid = pi.Document.RepositoryId;

                var connection = PwdiProjectPresentationDms.Dms.Provider.GetConnectionByDocument(odmaid);
                if (connection == null)
                    return "";

                if (!connection.IsLoggedIn && !connection.Login())
                    return "";

                itemLocalPath = PwdiProjectPresentationDms.Dms.Provider.PathFromOdmaId(odmaid);
                if (string.IsNullOrEmpty(itemLocalPath))
                    return "";

                if (updateDocument)
                {
                    string newPath;
                    documentUpdated = PwdiProjectPresentationDms.Dms.Provider.Document.UpdateLocalCopy(
                        odmaid, DmsApi.UpdateDocumentFlags.SetReadOnly, out newPath);
                }
            }
            else
            {
                itemLocalPath = pi.GetLocalPath(true);
                documentUpdated = true; // When we copy the file it is always updated
            }
            return itemLocalPath;
        }
        /// <summary>
        /// Returns path to mapped document. 
        /// The document will be updated depending on <paramref name="updateDocument"/> parameter:
        ///  - true: document will be updated if user has checkedIn flag set and updated values are retrieved from document storage
        ///  - false: document will be skipped if it was already mapped.
        /// </summary>
        public string GetMappedPath(ProjectItem pi, bool updateDocument, out bool documentUpdated, bool errorsVisibleForUser = true)
        {
            // Rejects null or inactive items and resolves the backing file. An item already mapped
            // in copy mode has its copy refreshed; an unmapped item is copied or linked through
            // CreateItemCopy. Returns an empty string on rejection or a missing backing file, and
            // null when CreateItemCopy fails.
            using (var logScope = new ScopesLogger())
            {
                documentUpdated = false;
                if (pi == null) return "";
                
                if (!pi.IsActive) return "";

                // Recreates the map if it was cleared. A call after Close therefore starts a fresh
                // mapping, instead of AddItemMapping silently ignoring the new entry.
                if (_origLocationToMapped == null)
                    _origLocationToMapped = new Dictionary<Guid, string>();

                string itemLocalPath = GetItemLocalPath(pi, updateDocument, out documentUpdated);
                // because in routine above we used  GetLocalPath instead of GetLatestLocalCopyPath we should ensure that
                // file exists here
                if (!File.Exists(itemLocalPath)) return "";

                string mappedPath;
                if (IsItemMapped(pi, out mappedPath))
                {
                    // In link mode an existing mapping is returned as it stands, because the link
                    // already points at the backing file. Only copy mode compares timestamps.
                    if (Project.UseCopyInsteadSymbolicLink)
                    {
                        // A mapped copy that has vanished counts as an update. It is recreated in
                        // the else branch below, creating its folder if needed.
                        if (!File.Exists(mappedPath))
                            documentUpdated = true;
                        try
                        {
                            if (File.Exists(mappedPath))
                            {
                                var dt = File.GetLastWriteTimeUtc(itemLocalPath);
                                // Any difference in UTC last-write time, newer or older, triggers
                                // a replace. The read-only flag is cleared first so that Delete
                                // succeeds on copies of read-only sources.
                                if (!dt.Equals(File.GetLastWriteTimeUtc(mappedPath)))
                                {
                                    if ((File.GetAttributes(mappedPath) & FileAttributes.ReadOnly) > 0)
                                        File.SetAttributes(mappedPath, (~FileAttributes.ReadOnly) & File.GetAttributes(mappedPath));

                                    File.Delete(mappedPath);
                                    File.Copy(itemLocalPath, mappedPath, false);
                                }
                            }
                            else
                            {
                                string dir = Path.GetDirectoryName(mappedPath);
                                if (!Directory.Exists(dir)) Directory.CreateDirectory(dir);
                                File.Copy(itemLocalPath, mappedPath, false);
                            }
                        }
                        catch
                        {
                            // Copy failures are only reported; the mapped path is still returned,
                            // stale or missing.
                            Ump.Provider.WriteError(string.Format(LocalizedStrings.ProjectDocument_GetMappedPath_Failed_to_update_document___0___in_mapped_location,
                                itemLocalPath), errorsVisibleForUser);
                        }
                    }
                    return mappedPath;
                }

                return CreateItemCopy(pi, itemLocalPath, errorsVisibleForUser);
            }
        }

        /// <summary>
        /// Places an item's file in its parent folder's MappedLocalFolder under the same file name,
        /// as a copy or a symbolic link depending on UseCopyInsteadSymbolicLink. It then records
        /// the result with AddItemMapping and returns the destination. Each failure is reported and
        /// returns null. Example: mapped folder M and source ...\a.dgn give M\a.dgn.
        /// </summary>
        private string CreateItemCopy(ProjectItem pitm, string localPath, bool errorsVisibleForUser = true)
        {
            // A null source leaves nothing to copy; the error is written only when the item has a
            // name.
            if (localPath == null)
            {
                if (pitm != null && pitm.Name != null)
                {
                    Ump.Provider.WriteError(
                        string.Format(LocalizedStrings.ProjectDocument_CreateItemCopy_Cannot_create_copy_for_item___0__,
                            pitm.Name
                            ), errorsVisibleForUser);
                }
                return null;
            }
            var fileName = Path.GetFileName(localPath);
            var destPath = Path.Combine(pitm.ParentFolder.MappedLocalFolder, fileName);
            if (string.IsNullOrEmpty(destPath))
            {
                Ump.Provider.WriteError(string.Format(LocalizedStrings.LocalBindDirNotDefinedFor0, localPath), errorsVisibleForUser);
                return null;
            }

            // Link mode with an existing destination. If GetTarget returns null or the destination
            // itself (compared case-insensitively), that file is returned at once, before
            // AddItemMapping. A link to another target is deleted so a new link can be made.
            if (!Project.UseCopyInsteadSymbolicLink && File.Exists(destPath))
            {
                var oldTarget = SymbolicLink.GetTarget(destPath);
                if (oldTarget == null || oldTarget.ToLower() == destPath.ToLower())
                {
                    return destPath;
                }
                else
                {
                    try
                    {
                        File.Delete(destPath);
                    }
                    catch
                    {
                        
                        Ump.Provider.WriteError(string.Format(LocalizedStrings.ProjectDocument_CreateItemCopy__cannot_update_document_link, destPath), errorsVisibleForUser);
                        return null;
                    }
                }
            }

            var destFolder = Path.GetDirectoryName(destPath);
            if (string.IsNullOrEmpty(destFolder))
            {
                Ump.Provider.WriteError(string.Format(LocalizedStrings.LocalBindingDirectory0notvalid, localPath), errorsVisibleForUser);
                return null;
            }
            try
            {
                if (!Directory.Exists(destFolder))
                    Directory.CreateDirectory(destFolder);
            }
            catch
            {
                Ump.Provider.WriteError(string.Format(LocalizedStrings.CannotCreateLocalBindDirectory0, destFolder), errorsVisibleForUser);
                return null;
            }

            // Copy mode: an existing symbolic link at the destination is deleted first. A link
            // that points to some other path that does not look like a DMS path is reported as a
            // conflict instead.
            if (Project.UseCopyInsteadSymbolicLink)
            {
                var oldTarget = SymbolicLink.GetTarget(destPath);
                if (oldTarget != null)
                {
                    if (oldTarget.ToLower() != destPath.ToLower() && !oldTarget.LooksLikeDmsPath())
                    {
                        Ump.Provider.WriteError(string.Format(LocalizedStrings.ProjectDocument_CreateItemCopy__is_already_linked_to_other_document, destPath), errorsVisibleForUser);
                        return null;
                    }

                    try
                    {
                        File.Delete(destPath);
                    }
                    catch
                    {
                        Ump.Provider.WriteError(string.Format(LocalizedStrings.ProjectDocument_CreateItemCopy__cannot_delete_symbolic_link_to_document, destPath), errorsVisibleForUser);
                        return null;
                    }
                }
                
                // A regular file with a different UTC write time is replaced, a missing one is
                // copied, and an up-to-date copy is kept.
                try
                {
                    if (File.Exists(destPath))
                    {
                        var dt = File.GetLastWriteTimeUtc(localPath);
                        if (!dt.Equals(File.GetLastWriteTimeUtc(destPath)))
                        {
                            if((File.GetAttributes(destPath) & FileAttributes.ReadOnly) > 0)
                                File.SetAttributes(destPath, (~FileAttributes.ReadOnly) & File.GetAttributes(destPath));

                            File.Delete(destPath);
                            File.Copy(localPath, destPath);
                        }
                    }
                    else
                    {
                        File.Copy(localPath, destPath);
                    }
                }
                catch 
                {
                    Ump.Provider.WriteError(string.Format(LocalizedStrings.ProjectDocument_CreateItemCopy__cannot_update_document, destPath), errorsVisibleForUser);
                    return null;
                }
            }
            else if (!SymbolicLink.CreateFileLink(destPath, localPath))
            {
                Ump.Provider.WriteError(string.Format(LocalizedStrings.ProjectDocument_CreateItemCopy__cannot_link_document, localPath), errorsVisibleForUser);
                return null;
            }
            AddItemMapping(pitm, destPath);
            return destPath;
        }

        /// <summary>
        /// Makes pi the active version among its versions. Other versions lose their mapping, which
        /// deletes their mapped files, and are deactivated. pi is activated and, when a mapping
        /// exists, mapped afresh with a document update. Each affected attachment is then switched
        /// to pi's Id. An item that is already active returns an empty list and changes nothing.
        /// </summary>
        public IEnumerable<Attachment> SetAsActiveVersion(ProjectItem pi, bool errorsVisibleForUser = false)
        {
            if (pi.IsActive)
                return new List<Attachment>();

            // Collected while pi is still inactive, before the flags below change.
            var atts = pi.GetAttachmentsAffectedByVersionSwitchTo().ToList();

            foreach (var other in pi.GetOtherVersions())
            {
                RemoveItemMapping(other);
                other.IsActive = false;
            }
            pi.IsActive = true;
            bool updated;
            // When there is no mapping (never built, or cleared by Close), no file is placed; only
            // flags and attachments change.
            if (_origLocationToMapped != null)
            {
                var mf = GetMappedPath(pi, true, out updated, errorsVisibleForUser);
                if (!string.IsNullOrEmpty(mf))
                {
                    AddItemMapping(pi, mf);
                }
            }
            atts.ForEach(att => att.SwitchToActiveVersion(pi.Id));
            return atts;
        }

        /// <summary>
        /// Sets specified project item as active. It may affect atthments, so it calls routine to see what 
        /// attachments will be affected and ask confirmation - permission to change bindings. If user rejects
        /// version switch, no changes on project document are made and <code>false</code> value is returned.
        /// If the <code>ProjectItem</code> was set to active based on user's response or no user interactio was made
        /// (i.e. there are no attachments affected by version switch), <code>true</code> value is returned.
        /// </summary>
        /// <param name="pi">ProjectDocumentItem to set as active</param>
        /// <param name="affectedAttachments">Out parameter containing attachment that will be affected by version switch.</param>
        public bool SetAsActiveVersionWithSwitch(ProjectItem pi, out List<Attachment> affectedAttachments, bool errorsVisibleForUser = false)
        {
            // The prompt lists each distinct master object name on its own line. Answering No
            // returns false before anything changes, while the out list still holds the affected
            // attachments.
            affectedAttachments = pi.GetAttachmentsAffectedByVersionSwitchTo().ToList();
            if(affectedAttachments.Any())
            {
                var items = affectedAttachments.Select(att => att.MasterObject.Name).Distinct().Aggregate((a, b) => a + "\n" + b);
                if (Ump.Provider.MsgBox(string.Format(LocalizedStrings.LinkVersionsFor0WillbeChanged, items),
                            LocalizedStrings.ItemNodeViewModel_SetAsActiveCmdExecute_Confirmation, MessageBoxButton.YesNo, MessageBoxImage.Question) ==
                    MessageBoxResult.No)
                    return false;
            }
            SetAsActiveVersion(pi, errorsVisibleForUser);
             return true;
        }

        /// <summary>
        /// Refreshes a DMS-mapped folder's items from the repository. Returns false with no changes
        /// when the folder is not DMS-mapped, the project is not checked out, or no connection can
        /// be found or logged in. Otherwise it returns true, even when the bound folder is not
        /// found, which only logs a warning.
        /// </summary>
        public bool SyncFolder(ProjectFolder projectFolder, bool errorsVisibleForUser)
        {
            if (!projectFolder.IsPwMapped) return false;

            if (!CheckedOut) return false;

            var pf = projectFolder.GetFolder();
            var con = PwdiProjectPresentationDms.Dms.Provider.GetConnectionByFolder(pf.OdmaId);
            if (con == null) return false;

            if (!con.IsLoggedIn && !con.Login()) return false;

            Project.PopulateDmsItems(projectFolder);

            // The stored repository path is updated only when the resolved folder is a real DMS
            // folder. Otherwise the old path stays, and an empty one triggers the warning below.
            if (!DmsApi.Folder.IsNullOrNotDms(pf))
            { 
                projectFolder.MappedRepositoryFolder.RepositoryPath = pf.Moniker;
            }

            if (string.IsNullOrEmpty(projectFolder.MappedRepositoryFolder.RepositoryPath))
            {
                Ump.Provider.WriteWarning(LocalizedStrings.CannotFindBoundFolder, errorsVisibleForUser);
            }
            return true;
        }

        /// <summary>
        /// Maps ProjectItem.Id to the path of its copy or link in the mapped local folder. Null
        /// means mapping is off: AddItemMapping and RemoveItemMapping then do nothing, and callers
        /// of IsItemMapped make sure the map exists first.
        /// </summary>
        private Dictionary<Guid, string> _origLocationToMapped;

        /// <summary>
        /// Overwrites any earlier path for the same item Id. Returns false only when mapping is
        /// off.
        /// </summary>
        private bool AddItemMapping(ProjectItem pitem, string mappedLocation)
        {
            if (_origLocationToMapped == null) return false;

            _origLocationToMapped[pitem.Id] = mappedLocation;
            return true;
        }

        /// <summary>
        /// Deletes the mapped file, copy or link, ignoring delete errors. The entry is removed even
        /// when the delete failed.
        /// </summary>
        private void RemoveItemMapping(ProjectItem pitem)
        {
            if (_origLocationToMapped == null) return;

            string mappedPath;
            if (IsItemMapped(pitem, out mappedPath))
            {
                try
                {
                    File.Delete(mappedPath);
                }
                catch
                {
                    // ignored
                }
                _origLocationToMapped.Remove(pitem.Id);
            }
        }

        /// <summary>
        /// Gives an empty string rather than null for items that are not mapped.
        /// </summary>
        private bool IsItemMapped(ProjectItem pitem, out string mappedLocation)
        {
            if (_origLocationToMapped.TryGetValue(pitem.Id, out mappedLocation))
                return true;
            mappedLocation = "";
            return false;
        }

        [SuppressMessage("ReSharper", "AssignNullToNotNullAttribute")]
        private bool InitialiseDocumentMapping(bool showReferenceCacheErrors = true)
        {
            // Starts a new map and walks each project item whose parent folder has a
            // MappedLocalFolder, keeping items that are DMS-mapped in a folder using that local
            // folder or are ProjectShare-mapped. Each active one with an existing backing file not
            // yet in the map gets its folder created and a call to CreateItemCopy. Backing files
            // are not refreshed here, because updateDocument is false.
            using (var logScope = new ScopesLogger())
            {
                _origLocationToMapped = new Dictionary<Guid, string>();
                // Holds mapped folders that could not be created. Later items in those folders are
                // skipped without retrying or repeating the error; folders that were created are
                // never added.
                var folderNamescache = new Dictionary<string, string>();
                foreach (var item in Project.ItemsFlat.Where(itm => itm.ParentFolder != null && !string.IsNullOrEmpty(itm.ParentFolder.MappedLocalFolder) &&
                    (itm.ParentFolder.UsesMappedLocalFolder && itm.IsPwMapped || itm.IsProjectShareMapped)))
                {
                    if (!folderNamescache.ContainsKey(item.ParentFolder.MappedLocalFolder) && item.IsActive  && !string.IsNullOrEmpty(item.ParentFolder.MappedLocalFolder))
                    {
                        bool updated = false;
                        var itemLocalPath = GetItemLocalPath(item, false, out updated);
                        if (!string.IsNullOrEmpty(itemLocalPath) && File.Exists(itemLocalPath))
                        {
                            string mappedPath;
                            // An item already in the fresh map was mapped earlier in this same
                            // pass, so it is reported as a warning instead of being mapped again.
                            if (IsItemMapped(item, out mappedPath))
                            {
                                Ump.Provider.WriteWarning(string.Format(LocalizedStrings.ProjectDocument_InitialiseDocumentMapping___0___is_already_linked_to___1__,
                                    itemLocalPath, mappedPath), showReferenceCacheErrors);
                            }
                            else
                            {
                                var mappedFolder = item.ParentFolder.MappedLocalFolder;
                                try
                                {
                                    if (!Directory.Exists(mappedFolder))
                                        Directory.CreateDirectory(mappedFolder);
                                }
                                catch
                                {
                                    Ump.Provider.WriteError(string.Format(LocalizedStrings.ProjectDocument_CreateItemCopy__cannot_create_dest_folder, mappedFolder), showReferenceCacheErrors);
                                    folderNamescache.Add(mappedFolder, mappedFolder);
                                    continue;
                                }
                                // CreateItemCopy uses its default, so its errors are visible
                                // whatever showReferenceCacheErrors says.
                                CreateItemCopy(item, itemLocalPath);
                            }
                        }
                    }
                }
                return true;
            }
        }

        [SuppressMessage("ReSharper", "EmptyGeneralCatchClause")]
        private bool ClearDocumentMapping()
        {
            // Deletes mapped files only in link mode; in copy mode the copies stay on disk, where
            // CreateItemCopy keeps an up-to-date one next time. Returns false when no mapping
            // existed.
            using (var logScope = new ScopesLogger())
            {
                if (_origLocationToMapped == null) return false;
                if (!Project.UseCopyInsteadSymbolicLink)
                {
                    foreach (var file in _origLocationToMapped.Values)
                    {
                        try
                        {
                            File.Delete(file);
                        }
                        catch
                        { }
                    }
                }

                _origLocationToMapped = null;
                return true;
            }
        }

        /// <summary>
        /// Shortcut that shows reference-cache errors.
        /// </summary>
        public bool ReinitialiseDocumentMapping()
        {
            return ReinitialiseDocumentMapping(true);
        }

        public bool ReinitialiseDocumentMapping(bool showReferenceCacheErrors)
        {
            using (var logScope = new ScopesLogger())
            {
                // The rebuild happens only when a mapping existed. With no current mapping nothing
                // is created, so a closed document stays unmapped and false is returned.
                if (!ClearDocumentMapping()) return false;

                return InitialiseDocumentMapping(showReferenceCacheErrors);
            }
        }
    }
}
