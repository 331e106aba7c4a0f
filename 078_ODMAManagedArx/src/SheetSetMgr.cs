/*
 * Keeps AutoCAD sheet set databases in step with an ODMA document management client: it tracks
 * which open sheet set databases are managed, listens to their events, and mirrors sheet
 * additions, deletions, paths and templates as DMS documents and references. Callers first post an
 * expected file with CurrentSheetSetPostedToOpen or SheetSetPostedToCreate; the event handler then
 * calls OpenDatabase or CreateDatabase, which build a SheetSetDBDescriptor and register it in
 * m_ManagedDatabases. Later events (AddSheet, DeleteSheet, DatabaseChanged, CloseDatabase) look
 * the database up there by its object handle. Public methods take a sheet set name or a
 * newline-separated tree path and resolve it against those registered databases.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;
using Interop.ACSMCOMPONENTS19Lib;
using System.IO;
using Autodesk.AutoCAD.Windows;

namespace ODMAManagedArx
{
    /// <summary>
    /// Single shared instance reached through Instance; the constructor throws if one already
    /// exists, and Dispose clears the slot so that a later Instance call can build a new one.
    /// </summary>
    public class SheetSetMgr : IDisposable
    {
        private const string sDWGExt = ".dwg";
        /// <summary>
        /// Flag value written on every DMS-related custom property (ODMAID, Dms Location, SheetID,
        /// TemplateODMAID); sheet ID bookkeeping in GetNewSheetID uses CUSTOM_SHEETSET_PROP
        /// instead.
        /// </summary>
        private const PropertyFlags DmsPropertyFlags = (PropertyFlags)8;
        private IAcSmSheetSetMgr m_SSM;            // AutoCAD Sheet Set Manager
        private SSMEventHandler managerEventHandler;
        /// <summary>
        /// Cookie returned by registering the manager-level event handler; Dispose passes it back
        /// to Unregister.
        /// </summary>
        private int m_cookie;
        /// <summary>
        /// Together with m_sImportLayoutPath, a single pending file-to-ODMAID pair set by
        /// AddFileNameToODMAidPair and read by AddSheet; a new call replaces the previous pair.
        /// </summary>
        private string m_sImportLayoutODMAID;
        private string m_sImportLayoutPath;
        public static bool EnableOnDemandCheckout = false;
        public static int UnlockTime = 10; // minutes
        public static int CheckUpdateTime = 30; // seconds

        private static SheetSetMgr m_Instance = null;
        public static SheetSetMgr Instance
        {
            get
            {
                // Lazily builds the instance on first access; the constructor's guard only passes
                // while m_Instance is still null, which is why construction happens before the
                // field is assigned.
                if (m_Instance == null)
                {
                    m_Instance = new SheetSetMgr();
                }
                return m_Instance;
            }
        }

        /// <summary>
        /// Descriptors of managed sheet set databases, keyed by descriptor ID; every lookup
        /// elsewhere uses the database object handle from GetObjectId().GetHandle() as the key.
        /// </summary>
        internal Hashtable m_ManagedDatabases = new Hashtable { };
        /// <summary>
        /// Path posted by CurrentSheetSetPostedToOpen; OpenDatabase only registers a database whose
        /// file name matches it case-insensitively, and the value is not cleared after use.
        /// </summary>
        private string m_DSTPostedToOpen = null;
        private bool m_DSTPostedToOpenReadOnly = false;
        private string m_DSTPostedToCreate = null;
        /// <summary>
        /// Counter for document IDs handed to the ODMA client; GetNextSheetSetID increments before
        /// returning, so the first ID issued is 256.
        /// </summary>
        private UInt64 m_iLastID = 255;
        private IntPtr m_DSTPostedToCreateID = IntPtr.Zero;
        /// <summary>
        /// One-shot flag from IsNeedToOpenNewSheet; AddSheet reads it and resets it to false at the
        /// start of every call.
        /// </summary>
        private bool m_bOpenSheetRequired = false;
        internal IAcSmSubset LastCreatedSheetset = null;
        private IDWGTitleblockUpdater m_TbUpdater = null;
        private bool m_needUpdateTitleBlocksOnOpen = false;
        /// <summary>
        /// Descriptor ID of a freshly created database whose document paths still need correcting;
        /// DatabaseChanged consumes it once and resets it to an empty string.
        /// </summary>
        internal string sDbNeedsToUpdatePathsID = "";

        #region settings
        /// <summary>
        /// Native call whose result decides, in AddSheet, whether a new sheet's parent folder path
        /// ends with the folder's description or its name.
        /// </summary>
        [DllImport("dmawin.dll", CharSet = CharSet.Unicode)]
        public static extern bool aaApi_GetDescriptionUsage();
        #endregion

        public SheetSetMgr()
        {
            // Guards the single-instance rule; a second direct construction throws while an
            // instance is alive.
            if (null != m_Instance)
            {
                throw new Exception("The SheetSetMgr can be created only once");
            }
            m_SSM = new AcSmSheetSetMgrClass();
            managerEventHandler = new SSMEventHandler(this);
            // Subscribes this manager to sheet set manager events; the returned cookie is needed
            // later for Unregister in Dispose.
            m_cookie = m_SSM.Register(managerEventHandler);
        }

        /// <summary>
        /// Tears down in this order: manager event subscription, per-database hooks, the read-only
        /// file attribute on databases opened read-only, then closes every database in the manager
        /// and releases the instance slot.
        /// </summary>
        public void Dispose()
        {
            m_SSM.Unregister(m_cookie);
            SheetSetDBDescriptor descr;
            // Iterates a snapshot of the keys taken into an ArrayList rather than the live key
            // collection.
            foreach (string key in new ArrayList(m_ManagedDatabases.Keys))
            {
                descr = m_ManagedDatabases[key] as SheetSetDBDescriptor;
                UnRegisterDatabase(descr);

                if (descr.ReadOnly)
                {
                    // clear readonly for managed database if it was set
                    File.SetAttributes(descr.Database.GetFileName(), File.GetAttributes(descr.Database.GetFileName()) & ~FileAttributes.ReadOnly);
                }
            }
            // Closes all databases known to the sheet set manager, managed or not, after the
            // managed ones have been unhooked.
            m_SSM.CloseAll();
            m_TbUpdater = null;
            managerEventHandler = null;
            m_Instance = null;
        }
        /// <summary>
        /// Adds a descriptor only once per ID; a repeated ID leaves the existing entry and its
        /// event registrations untouched.
        /// </summary>
        private void RegisterDatabase(SheetSetDBDescriptor dbdescr)
        {
            if (false == m_ManagedDatabases.Contains(dbdescr.ID))
            {
                m_ManagedDatabases.Add(dbdescr.ID, dbdescr);
                // register new database and appropriate sheetset
                dbdescr.dbCookies = dbdescr.Database.Register(managerEventHandler);
                dbdescr.sheetCookies = dbdescr.Database.GetSheetSet().Register(managerEventHandler);

                // Also hands the descriptor to sessionFileManager after the event hooks are in
                // place.
                sessionFileManager.addDocument(dbdescr);
            }
        }
        /// <summary>
        /// Removes hooks but leaves the descriptor in m_ManagedDatabases; callers remove or clear
        /// the table themselves. The read-only-for-inaccessible call runs first because it only
        /// acts while the database is still in the table.
        /// </summary>
        private void UnRegisterDatabase(SheetSetDBDescriptor dbdescr)
        {
            if (m_ManagedDatabases.Contains(dbdescr.ID))
            {
                try
                {
                    SetReadOnlyForInaccessibleSheets(dbdescr.Database, false);
                    dbdescr.Database.Unregister(dbdescr.dbCookies);
                    dbdescr.Database.GetSheetSet().Unregister(dbdescr.sheetCookies);

                    dbdescr.StopCheckInThread();
                }
                catch (Exception e)
                {
                    odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_ERROR, "UnRegisterDatabase exception:" + e.Message);
                }
            }
        }
        /// <summary>
        /// Drops and re-adds the sheet set event registration, replacing the stored sheet cookie;
        /// the database-level cookie is left as is.
        /// </summary>
        private void ReRegisterHooks(SheetSetDBDescriptor descr)
        {
            descr.Database.GetSheetSet().Unregister(descr.sheetCookies);
            descr.sheetCookies = descr.Database.GetSheetSet().Register(managerEventHandler);
        }
        /// <summary>
        /// Re-hooks only databases found in the managed table; calls for other databases do
        /// nothing.
        /// </summary>
        internal void ReRegisterHooks(AcSmDatabase db)
        {
            string id = db.GetObjectId().GetHandle();
            if (true == m_ManagedDatabases.Contains(id))
            {
                SheetSetDBDescriptor descr = m_ManagedDatabases[id] as SheetSetDBDescriptor;
                ReRegisterHooks(descr);
            }
        }

        /// <summary>
        /// Event-side half of the open protocol: acts only when a path was posted and the opened
        /// database's file name matches it ignoring case.
        /// </summary>
        internal void OpenDatabase(AcSmDatabase db)
        {
            if (m_DSTPostedToOpen == null)
            {
                return;
            }
            if (db.GetFileName().ToLower() == m_DSTPostedToOpen.ToLower())
            {
                SheetSetDBDescriptor newDescr = new SheetSetDBDescriptor(db, this.m_DSTPostedToOpenReadOnly, db.GetFileName().ToLower());
                // Gives the database document a fresh ID and binds that ID to the posted path in
                // the ODMA client before any document query uses it.
                IntPtr id = GetNextSheetSetID();
                odmaClient.currentDocumentSetID(id, m_DSTPostedToOpen);
                newDescr.dbDocumentID = id;
                newDescr.ReadOnly = this.m_DSTPostedToOpenReadOnly;
                // The buffer is seeded with a request string before documentGetInfo; whatever the
                // call leaves in it is stored as the descriptor's PWMoniker.
                StringBuilder sb = new StringBuilder(255);
                sb.Append("ODM_PW_MONIKER");
                odmaClient.documentGetInfo(newDescr.dbDocumentID, (Int32)odmaClient.DocumentInfo.DOCUMENT_MONIKER, sb, 255);
                newDescr.PWMoniker = sb.ToString();

                // Registration must come before CorrectDocumentPaths, because
                // SetReadOnlyForInaccessibleSheets, reached from there, only acts on databases
                // already in the managed table.
                RegisterDatabase(newDescr);
                AddWorkingDirAsResourcesLocation(db);
                CorrectDocumentPaths(db);
                SheetSetProcessor.FetchRootObjects(db);
                // Title blocks are refreshed here only when setNeedUpdateTbOnOpen(true) was called
                // earlier.
                if (m_needUpdateTitleBlocksOnOpen)
                {
                    updateTBsInDatabase(db, TBUpdateType.UpdateDrawing);
                }
                odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "DST database opened:" + newDescr.PWMoniker);
                if (EnableOnDemandCheckout == true)
                {
                    newDescr.ScheduleUnlock(false);
                }
            }
        }
        /// <summary>
        /// Event-side half of the create protocol: acts only when a file was posted by
        /// SheetSetPostedToCreate and the new database's file name matches it ignoring case; the
        /// posted document ID becomes the descriptor's ID.
        /// </summary>
        internal void CreateDatabase(AcSmDatabase db)
        {
            if (m_DSTPostedToCreate == null)
            {
                return;
            }
            if (db.GetFileName().ToLower() == m_DSTPostedToCreate.ToLower())
            {
                SheetSetDBDescriptor newDescr = new SheetSetDBDescriptor(db, false, db.GetFileName().ToLower());
                newDescr.dbDocumentID = m_DSTPostedToCreateID;
                StringBuilder sb = new StringBuilder(255);
                sb.Append("ODM_PW_MONIKER");
                odmaClient.documentGetInfo(newDescr.dbDocumentID, (Int32)odmaClient.DocumentInfo.DOCUMENT_MONIKER, sb, 255);
                newDescr.PWMoniker = sb.ToString();
                RegisterDatabase(newDescr);
                AddWorkingDirAsResourcesLocation(db);
                // Marks this database so that the next DatabaseChanged for it runs
                // CorrectDocumentPaths once.
                this.sDbNeedsToUpdatePathsID = newDescr.ID;
                // Saves the new database document through the client before its folder information
                // is read back below.
                odmaClient.documentSave(newDescr.dbDocumentID, (uint)odmaClient.SaveFlags.SF_NoSave, 1, 1);
                // Seeded with a request string; the text left by documentGetInfo is written to the
                // sheet set's ODMAID property.
                StringBuilder synch = new StringBuilder(255);
                synch.Append("DOC_FOLDER_ODMAID");
                odmaClient.documentGetInfo(newDescr.dbDocumentID, (Int32)odmaClient.DocumentInfo.DOCUMENT_MONIKER, synch, 255);
                try
                {
                    // Custom property writes are wrapped in LockDb/UnlockDb, with the unlock in
                    // finally so a failing write still releases the database.
                    db.LockDb(db);
                    SetProperty(db.GetSheetSet(), DmsPropertyFlags, "ODMAID", synch.ToString());
                }
                finally
                {
                    db.UnlockDb(db, true);
                }
                // Clearing the posted ID ends the creation phase, during which DatabaseChanged,
                // AddSheet and DeleteSheet treat this database specially.
                this.m_DSTPostedToCreateID = IntPtr.Zero;
                odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "DST database created:" + newDescr.PWMoniker);
                newDescr.ScheduleUnlock(false);
            }
        }
        /// <summary>
        /// Ignores databases not in the managed table. Order matters: hooks are removed while the
        /// descriptor still refers to the database, the file attribute is cleared, the sheet set
        /// manager closes the database, documents opened for it are closed, the entry is removed,
        /// and only then is the DMS document deleted or closed.
        /// </summary>
        internal void CloseDatabase(AcSmDatabase db, bool bDelete)
        {
            string id = db.GetObjectId().GetHandle();
            if (m_ManagedDatabases.Contains(id))
            {
                SheetSetDBDescriptor descr = m_ManagedDatabases[id] as SheetSetDBDescriptor;
                UnRegisterDatabase(descr);
                if (descr.ReadOnly)
                {
                    File.SetAttributes(db.GetFileName(), File.GetAttributes(db.GetFileName()) & ~FileAttributes.ReadOnly);
                }

                m_SSM.Close(db);
                descr.Database = null;
                descr.CloseUsedDocuments();
                m_ManagedDatabases.Remove(id);
                if (true == bDelete)
                {
                    odmaClient.documentDelete(descr.dbDocumentID);
                }
                else
                {
                    odmaClient.documentClose(descr.dbDocumentID);
                }
                // Lets DMS on/off commands re-evaluate their enabled state now that the set of
                // managed databases has changed.
                DmsOnOffCommandHandler.RaiseCanExecuteChanged();
                odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "DST database closed:" + descr.PWMoniker);
            }
        }
        /// <summary>
        /// Same teardown as CloseDatabase for every managed database, but DMS documents and used
        /// documents are closed only when closeDmsDocument is true; the table is cleared after the
        /// loop so enumeration stays valid.
        /// </summary>
        public void CloseAllDatabases(bool closeDmsDocument)
        {
            foreach (SheetSetDBDescriptor descr in m_ManagedDatabases.Values)
            {
                UnRegisterDatabase(descr);
                if (descr.ReadOnly)
                {
                    File.SetAttributes(descr.Database.GetFileName(), File.GetAttributes(descr.Database.GetFileName()) & ~FileAttributes.ReadOnly);
                }
                m_SSM.Close(descr.Database);
                if (true == closeDmsDocument)
                {
                    odmaClient.documentClose(descr.dbDocumentID);
                    descr.CloseUsedDocuments();
                }
            }
            m_ManagedDatabases.Clear();
            DmsOnOffCommandHandler.RaiseCanExecuteChanged();
        }

        /// <summary>
        /// Time of the last ODMACL_SelectFailed result from the save in DatabaseChanged; starts at
        /// MinValue so the first change always attempts a save.
        /// </summary>
        private DateTime ErrorTime = DateTime.MinValue;

        /// <summary>
        /// Handles a change on a managed database: saves its DMS document when the descriptor is
        /// locked, re-registers sheet set hooks, and runs a pending path correction. Changes to a
        /// database still being created are ignored.
        /// </summary>
        internal void DatabaseChanged(AcSmDatabase db)
        {
            string id = db.GetObjectId().GetHandle();
            if (m_ManagedDatabases.Contains(id))
            {
                SheetSetDBDescriptor descr = m_ManagedDatabases[id] as SheetSetDBDescriptor;
                if (this.m_DSTPostedToCreateID == descr.dbDocumentID)
                {
                    return;
                }
                // Throttles saves: after a save returns ODMACL_SelectFailed, further changes
                // within one second skip the save, e.g. an error at 10:00:00.2 suppresses saves
                // until just after 10:00:01.2.
                if (DateTime.UtcNow.Subtract(ErrorTime).TotalSeconds > 1)
                {
                    // Locks the descriptor so the save and the temporary change to
                    // DoNotLockDocumentOnWriteAccess are not interleaved with other code that
                    // locks the same descriptor.
                    lock (descr)
                    {
                        if (descr.IsLocked == true)
                        {
                            // DoNotLockDocumentOnWriteAccess is forced to true only for the
                            // duration of the save, then restored to its previous value.
                            bool tempDoNotLockStatus = descr.DoNotLockDocumentOnWriteAccess;
                            descr.DoNotLockDocumentOnWriteAccess = true;
                            if (odmaClient.documentSave(descr.dbDocumentID, (uint)odmaClient.SaveFlags.SF_NoSave, (uint)odmaClient.SaveFlags.SF_NoSave, (uint)odmaClient.SaveFlags.SF_NoSave) == odmaClient.ErrorCodes.ODMACL_SelectFailed)
                            {
                                ErrorTime = DateTime.UtcNow;
                            }
                            descr.DoNotLockDocumentOnWriteAccess = tempDoNotLockStatus;
                        }
                    }
                }

                ReRegisterHooks(descr);
                // One-time path correction requested by CreateDatabase; the ID is cleared first so
                // later changes do not repeat it.
                if (sDbNeedsToUpdatePathsID == descr.ID)
                {
                    sDbNeedsToUpdatePathsID = "";
                    CorrectDocumentPaths(db);
                }
            }
        }

        /// <summary>
        /// Depth-first search through sheets and nested subsets for a sheet whose layout file
        /// matches sFileName ignoring case; returns the first non-empty ODMAID found, or null when
        /// none matches. Sheets with an empty ODMAID are skipped and the search continues.
        /// </summary>
        private string getODMAIDforReferencedFile(IAcSmEnumComponent sheets, string sFileName)
        {
            IAcSmComponent o;
            while ((o = sheets.Next()) != null)
            {
                if (o is IAcSmSheet)
                {
                    IAcSmSheet sheet = (IAcSmSheet)o;
                    if (sheet.GetLayout().GetFileName().ToLower() == sFileName.ToLower())
                    {
                        string sODMAId = GetSheetODMAID(sheet);
                        if (sODMAId != "")
                        {
                            return sODMAId;
                        }
                    }
                }
                else if (o is IAcSmSubset)
                {
                    IAcSmSubset subset = (IAcSmSubset)o;
                    string sODMAId = getODMAIDforReferencedFile(subset.GetSheetEnumerator(), sFileName);
                    if (sODMAId != null)
                    {
                        return sODMAId;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Arms AddSheet to open the next added sheet's document; the flag applies to one AddSheet
        /// call only.
        /// </summary>
        public void IsNeedToOpenNewSheet(bool bOpenRequired)
        {
            m_bOpenSheetRequired = bOpenRequired;   //will be set to false in AddSheet
        }

        /// <summary>
        /// Resolves a sheet's DMS document ID through the reference stored on its database document
        /// under the sheet's SheetID; returns an empty string when the sheet, its database, managed
        /// status, SheetID or the client lookup is missing or fails.
        /// </summary>
        private string GetSheetODMAID(IAcSmSheet sheet)
        {
            if (null == sheet)
            {
                return "";
            }
            AcSmDatabase db = sheet.GetDatabase();
            if (null == db)
            {
                return "";
            }
            string id = db.GetObjectId().GetHandle();
            if (false == m_ManagedDatabases.Contains(id))
            {
                return "";
            }
            var SheetPropObj = sheet.GetCustomPropertyBag().GetProperty("SheetID");
            if (null == SheetPropObj || null == SheetPropObj.GetValue())
            {
                return "";
            }
            // The SheetID property value is parsed as an unsigned 64-bit number, so it must hold a
            // decimal string.
            UInt64 sheetID = UInt64.Parse(SheetPropObj.GetValue() as string);
            SheetSetDBDescriptor descr = m_ManagedDatabases[id] as SheetSetDBDescriptor;
            StringBuilder path = new StringBuilder(255);
            uint uiResult = odmaClient.documentReferenceGetODMAID(descr.dbDocumentID, sheetID, sheet.GetLayout().GetFileName(), path, path.Capacity);
            if (0 != uiResult)
            {
                return "";
            }
            return path.ToString();
        }

        /// <summary>
        /// Returns the pending import ODMAID when sFileName matches the stored path ignoring case,
        /// or when the stored ODMAID is MULTIPLE_ODMA_ID and the stored path contains the file's
        /// name; otherwise null. Example: stored path c:\w\a.dwg and sFileName C:\W\A.DWG match
        /// through the first test.
        /// </summary>
        private string getODMAIDfromDefferedToAttach(string sFileName)
        {
            if (m_sImportLayoutPath != null)
            {
                if (sFileName.ToLower() == m_sImportLayoutPath || (m_sImportLayoutPath.Contains(Path.GetFileName(sFileName).ToLower()) && m_sImportLayoutODMAID == "MULTIPLE_ODMA_ID"))
                {
                    return m_sImportLayoutODMAID;
                }
            }
            return null;
        }
        /// <summary>
        /// Mirrors a newly added sheet into the DMS. The ODMAID source is tried in order: pending
        /// import pair, then another sheet already using the same layout file. With no ODMAID and
        /// the layout inside the subset's new-sheet folder, a new DMS document is created; with an
        /// ODMAID, a reference is attached; otherwise nothing is recorded.
        /// </summary>
        internal void AddSheet(AcSmDatabase db, IAcSmSheet sheet)
        {
            // remember value of m_bOpenSheetRequired because we set it to false immediately
            bool bOpen = m_bOpenSheetRequired;
            m_bOpenSheetRequired = false;
            // The open flag has already been reset above, so an early return here still consumes
            // it.
            if (null == db || null == sheet || false == odmaClient.GetDmsEnabled())
            {
                return;
            }
            string id = db.GetObjectId().GetHandle();
            if (true == m_ManagedDatabases.Contains(id))
            {
                SheetSetDBDescriptor descr = m_ManagedDatabases[id] as SheetSetDBDescriptor;
                string sODMAId = null;
                string sFileName = sheet.GetLayout().GetFileName();

                if (this.m_DSTPostedToCreateID == descr.dbDocumentID)
                {
                    odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_WARNING, "New sheet:" + sFileName + " is added while shee set creation");
                }

                sODMAId = getODMAIDfromDefferedToAttach(sFileName); //check deffered attach list
                if (sODMAId == null)
                {
                    sODMAId = getODMAIDforReferencedFile(descr.Database.GetSheetSet().GetSheetEnumerator(), sheet.GetLayout().GetFileName());  //check current file is refer
                }

                // A sheet ID is allocated before the branch is chosen; it becomes the reference
                // element ID on the database document and the sheet's SheetID property.
                UInt64 sheetID = GetNewSheetID(db);
                IAcSmSubset sheetSet = (IAcSmSubset)sheet.GetOwner();
                string sNewSheetSaveLocation = sheetSet.GetNewSheetLocation().GetFileName();
                // A new DMS document is created only when the layout file sits directly in the
                // subset's new-sheet location, compared ignoring case; e.g. location C:\w\Sheets
                // and file C:\w\Sheets\A1.dwg qualify, while C:\w\Other\A1.dwg falls through to
                // the final return.
                if (sODMAId == null && sNewSheetSaveLocation.ToLower() == Path.GetDirectoryName(sFileName).ToLower())
                {
                    odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_TRACE, "SheetSetMgr.AddSheet,create new sheet on dms");
                    //create new document for current sheet
                    StringBuilder path = new StringBuilder(255);
                    uint iRC = odmaClient.NewDocument(path, 16u, null, sheet.GetLayout().GetFileName());
                    if (iRC == 0)
                    {
                        StringBuilder sParentFolder = new StringBuilder(255);
                        // The parent folder comes from the subset's ODMAID folder as its file path
                        // plus a backslash and its description or name, e.g. Projects\Site and
                        // Sheets give Projects\Site\Sheets; without that property the database
                        // document's file path is used.
                        var sheetSetPropObj = sheetSet.GetCustomPropertyBag().GetProperty("ODMAID");
                        if (sheetSetPropObj != null && null != sheetSetPropObj.GetValue())
                        {
                            //explisit writte parent folder for new files
                            StringBuilder name = new StringBuilder(255);
                            odmaClient.odmaFolderGetInfo(sheetSetPropObj.GetValue().ToString(), (Int32)odmaClient.DocumentInfo.DOCUMENT_FILEPATH, name, 255);
                            StringBuilder sBrcode = new StringBuilder(255);
                            if (SheetSetMgr.aaApi_GetDescriptionUsage())
                            {
                                odmaClient.odmaFolderGetInfo(sheetSetPropObj.GetValue().ToString(), (Int32)odmaClient.DocumentInfo.DOCUMENT_DESCRIPTION, sBrcode, 255);
                            }
                            else
                            {
                                odmaClient.odmaFolderGetInfo(sheetSetPropObj.GetValue().ToString(), (Int32)odmaClient.DocumentInfo.DOCUMENT_NAME, sBrcode, 255);
                            }
                            sParentFolder = name.Append("\\").Append(sBrcode);
                        }
                        else
                        {
                            odmaClient.documentGetInfo(descr.dbDocumentID, (Int32)odmaClient.DocumentInfo.DOCUMENT_FILEPATH, sParentFolder, 255);
                        }
                        odmaClient.odmaDocumentSetInfo(path.ToString(), (Int32)odmaClient.DocumentInfo.DOCUMENT_NAME, sheet.GetLayout().GetName());
                        odmaClient.odmaDocumentSetInfo(path.ToString(), (Int32)odmaClient.DocumentInfo.DOCUMENT_FILEPATH, sParentFolder.ToString());
                        // The new document is marked to be created checked out before the SaveAs
                        // below, so it stays editable until closed.
                        odmaClient.odmaDocumentSetInfo(path.ToString(), (Int32)odmaClient.DocumentInfo.DOCUMENT_MONIKER, "ODM_PW_CREATE_CHECKEDOUT=ON");

                        StringBuilder newSheetDocumentPath = new StringBuilder(255);

                        odmaClient.odmaDocumentSaveAs(path.ToString(), newSheetDocumentPath, true, odmaClient.DocumentSaveAsType.UseExistingDocumentAllowOverwrite);
                        // Links the saved document to the sheet set document under the allocated
                        // sheet ID, so GetSheetODMAID can later resolve it from the sheet's
                        // SheetID.
                        odmaClient.documentReferenceAttach(descr.dbDocumentID, newSheetDocumentPath.ToString(), sheetID, odmaClient.OdmaReferenceType.REFERENCETYPE_Sheet, 0, 0);
                        //set custom properties
                        StringBuilder DmsLoc = new StringBuilder(255);
                        DmsLoc.Append("ODM_PW_MONIKER");
                        odmaClient.odmaDocumentGetInfo(newSheetDocumentPath.ToString(), (Int32)odmaClient.DocumentInfo.DOCUMENT_MONIKER, DmsLoc, 255);
                        SetProperty(sheet, DmsPropertyFlags, "Dms Location", DmsLoc.ToString());
                        SetProperty(sheet, DmsPropertyFlags, "SheetID", sheetID.ToString());
                        // When no open was requested the new document is closed right away,
                        // leaving it checked in; otherwise it is opened through its reference.
                        if (false == bOpen)
                        {   //no sheet was opened
                            //set the just created document as checked in
                            odmaClient.odmaDocumentClose(newSheetDocumentPath.ToString(), true);
                        }
                        else
                        {   //sheet has been opened
                            openSheetReferenceAsNewDocument(sheet, false);
                        }
                        // Saves the sheet set database document so the newly attached reference is
                        // stored.
                        odmaClient.documentSave(descr.dbDocumentID, (uint)odmaClient.SaveFlags.SF_NoSave, (uint)odmaClient.SaveFlags.SF_NoSave, 1);
                        odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "New sheet:" + sFileName + " is added as " + newSheetDocumentPath.ToString());
                        odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "Is referenced as " + sheetID.ToString() + "refelm");
                    }
                }
                else if (null != sODMAId)
                {
                    odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_TRACE, "SheetSetMgr.AddSheet,attach the reference to the referenced file");
                    // MULTIPLE_ODMA_ID means the target is chosen through
                    // documentReferenceAttachSelected by file name, after which the chosen
                    // document's ODMAID is read back under the same sheet ID.
                    if (sODMAId != "MULTIPLE_ODMA_ID")
                    {
                        odmaClient.documentReferenceAttach(descr.dbDocumentID, sODMAId, (UInt64)sheetID, odmaClient.OdmaReferenceType.REFERENCETYPE_Sheet, 0, 0);
                    }
                    else
                    {
                        odmaClient.documentReferenceAttachSelected(descr.dbDocumentID, (UInt64)sheetID, odmaClient.OdmaReferenceType.REFERENCETYPE_Sheet, Path.GetFileName(sFileName), 0, 0);
                        StringBuilder path = new StringBuilder(255);
                        odmaClient.documentReferenceGetODMAID(descr.dbDocumentID, sheetID, sFileName, path, 255);
                        sODMAId = path.ToString();
                    }
                    StringBuilder DmsLoc = new StringBuilder(255);
                    DmsLoc.Append("ODM_PW_MONIKER");
                    odmaClient.odmaDocumentGetInfo(sODMAId, (Int32)odmaClient.DocumentInfo.DOCUMENT_MONIKER, DmsLoc, 255);
                    SetProperty(sheet, DmsPropertyFlags, "Dms Location", DmsLoc.ToString());
                    SetProperty(sheet, DmsPropertyFlags, "SheetID", sheetID.ToString());
                    odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "Existing sheet:" + sFileName + "(" + sODMAId + ")");
                    odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "Is referenced as " + sheetID.ToString() + "refelm");
                    if (true == bOpen)
                    {   //sheet was opened
                        openSheetReferenceAsNewDocument(sheet, false);
                    }
                }
                else
                {
                    return;
                }
                // Reached by both the create and the attach branches; opens the reference so the
                // client tracks the new sheet's layout file.
                StringBuilder modukeName = new StringBuilder(255);
                //support resync of new sheets:
                odmaClient.documentReferenceOpen(descr.dbDocumentID, sheet.GetLayout().GetFileName(), modukeName, modukeName.Capacity,
                sheetID, IntPtr.Zero, 0,
                odmaClient.OdmaReferenceType.REFERENCETYPE_Sheet, (false), (true), (false), (false));
            }
        }
        /// <summary>
        /// Detaches the database document's reference stored under the sheet's SheetID; sheets
        /// without that property and unmanaged databases are ignored. During creation it only adds
        /// a warning before detaching.
        /// </summary>
        internal void DeleteSheet(AcSmDatabase db, IAcSmSheet sheet)
        {
            odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_TRACE, "SheetSetMgr.DeleteSheet");
            if (null == db || null == sheet)
            {
                return;
            }
            string id = db.GetObjectId().GetHandle();
            if (true == m_ManagedDatabases.Contains(id))
            {
                SheetSetDBDescriptor descr = m_ManagedDatabases[id] as SheetSetDBDescriptor;
                var SheetPropObj = sheet.GetCustomPropertyBag().GetProperty("SheetID");
                if (null == SheetPropObj || null == SheetPropObj.GetValue())
                {
                    return;
                }

                // Throws if the SheetID text is not a valid unsigned number, unlike
                // setNewLayoutForSheet, which uses TryParse.
                UInt64 sheetID = UInt64.Parse(SheetPropObj.GetValue() as string);
                if (this.m_DSTPostedToCreateID == descr.dbDocumentID)
                {
                    odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_WARNING, "New sheet:" + sheetID.ToString() + " is deleted while sheet set creation");
                }
                odmaClient.documentReferenceDetach(descr.dbDocumentID, "", sheetID);

            }
        }
        /// <summary>
        /// Builds a SheetSetIterator over the database with a view processor and path changers for
        /// sheets and subsets, then switches on read-only handling of inaccessible sheets for the
        /// database document.
        /// </summary>
        internal void CorrectDocumentPaths(AcSmDatabase db)
        {
            SheetSetIterator iter = new SheetSetIterator(db,
                new SheetViewProcessor(),
                new SheetPathChanger(this),
                new SubSetPathChanger(this));
            SetReadOnlyForInaccessibleSheets(db, true);
        }

        /// <summary>
        /// Adds the parent of the folder holding the database file as a resource location, unless
        /// already listed ignoring case. Example: C:\w\Proj\Set\a.dst gives C:\w\Proj.
        /// </summary>
        private void AddWorkingDirAsResourcesLocation(AcSmDatabase db)
        {
            string sDatabaseWorkDir = System.IO.Directory.GetParent(System.IO.Path.GetDirectoryName(db.GetFileName())).ToString();
            IAcSmEnumFileReference f = db.GetSheetSet().GetResources().GetEnumerator();
            IAcSmFileReference rr;
            while ((rr = f.Next()) != null)
            {
                // Returns without locking when the folder is already a resource, so repeated opens
                // do not add duplicates.
                if (rr.GetFileName().ToLower() == sDatabaseWorkDir.ToLower())
                {
                    return;
                }
            }
            try
            {
                db.LockDb(db);
                rr = new AcSmFileReferenceClass();
                rr.InitNew(db);
                rr.SetFileName(sDatabaseWorkDir);
                db.GetSheetSet().GetResources().Add(rr);
            }
            finally
            {
                db.UnlockDb(db, true);
            }
        }

        /// <summary>
        /// Creates a new custom property value on each call and sets it under key, replacing any
        /// existing value for that key; callers lock the database around this where needed.
        /// </summary>
        internal void SetProperty(IAcSmComponent pComp, PropertyFlags propertyFlag, string key, string val)
        {
            IAcSmPersist pPersist = pComp.GetCustomPropertyBag();
            AcSmCustomPropertyValue pCustProp = new AcSmCustomPropertyValueClass();
            pCustProp.InitNew(pPersist);
            pCustProp.SetFlags(propertyFlag);
            pCustProp.SetValue(val);
            pComp.GetCustomPropertyBag().SetProperty(key, pCustProp);
        }
        /// <summary>
        /// Reads LastSheetID from the sheet set (treated as 0 when absent), adds two, stores it
        /// back and returns it; e.g. absent gives 2, then 4, then 6, so issued IDs are even and
        /// increase per database.
        /// </summary>
        internal UInt64 GetNewSheetID(AcSmDatabase db)
        {
            var LastSheetID = db.GetSheetSet().GetCustomPropertyBag().GetProperty("LastSheetID");
            string id;
            if (null == LastSheetID)
            {
                id = "0";
            }
            else
            {
                id = LastSheetID.GetValue() as string;
            }
            UInt64 iID = UInt64.Parse(id);
            iID++;
            iID++;
            SetProperty(db.GetSheetSet(), PropertyFlags.CUSTOM_SHEETSET_PROP, "LastSheetID", iID.ToString());
            return iID;
        }

        /// <summary>
        /// Returns the first managed database whose sheet set name equals sName exactly
        /// (case-sensitive), or null.
        /// </summary>
        private AcSmDatabase getDatabaseByName(string sName)
        {
            foreach (SheetSetDBDescriptor di in m_ManagedDatabases.Values)
            {
                if (di.Database.GetSheetSet().GetName() == sName)
                {
                    return di.Database;
                }
            }
            return null;
        }

        /// <summary>
        /// Removes line breaks, splits on colons and returns the first token ending in .dwg,
        /// trimmed; e.g. File: C:\x\a.dwg yields \x\a.dwg because the drive colon also splits. An
        /// empty result means callers apply no file filter.
        /// </summary>
        private string findFileNameInDescription(string sDescr)
        {
            sDescr = sDescr.Replace("\n", "").Replace("\r", "");
            string[] tokens = sDescr.Split(':');
            for (int i = 0; i < tokens.Length; i++)
            {
                if (true == tokens[i].EndsWith(sDWGExt, StringComparison.InvariantCultureIgnoreCase))
                {
                    return tokens[i].Trim();
                }
            }
            return "";
        }

        /// <summary>
        /// Display text compared against tree path tokens and sheet names: number, space, dash,
        /// space, title when a number exists, e.g. A1 - Plan, else the title alone.
        /// </summary>
        private string getSheetDisplayName(IAcSmSheet sheet)
        {
            if (sheet.GetNumber() != "")
            {
                return (sheet.GetNumber() + " - " + sheet.GetTitle());
            }
            else
            {
                return sheet.GetTitle();
            }
        }

        /// <summary>
        /// Resolves a newline-separated tree path: the first token is not used, the second names
        /// the sheet set, middle tokens name nested subsets, and the last must equal a sheet's
        /// display name. Sheets are only matched on the last token; any unmatched token returns
        /// null.
        /// </summary>
        private IAcSmSheet findSheetByPathinTree(string PathInTree)
        {
            string[] tokens = PathInTree.Split('\n');
            AcSmDatabase db = getDatabaseByName(tokens[1]);
            if (null == db)
            {
                return null;
            }
            IAcSmComponent o;
            IAcSmEnumComponent subsets = db.GetSheetSet().GetSheetEnumerator();
            // Each pass consumes one token; a matching subset replaces the enumerator so the next
            // token is searched inside it.
            for (int i = 2; i < tokens.Length; i++)
            {
                bool bNextTokenIsSubsetInDatabase = false;
                while ((o = subsets.Next()) != null)
                {
                    if ((o is IAcSmSheet) && (i == (tokens.Length - 1)))
                    {
                        IAcSmSheet sheet = (IAcSmSheet)o;
                        if (getSheetDisplayName(sheet) == tokens[i])
                        {
                            return sheet;
                        }
                    }
                    else if (o is IAcSmSubset)
                    {
                        IAcSmSubset sb = (IAcSmSubset)o;
                        if ((sb.GetName() == tokens[i]) && (i <= tokens.Length - 1))
                        {
                            subsets = sb.GetSheetEnumerator();
                            bNextTokenIsSubsetInDatabase = true;
                            break;
                        }
                    }
                }
                if (false == bNextTokenIsSubsetInDatabase)
                {
                    return null;
                }
            }
            return null;
        }

        /// <summary>
        /// Like findSheetByPathinTree, but the last token may name a subset (returned) or a sheet
        /// (its owning subset returned). A path with only two tokens, or any path that never
        /// matches inside the loop, returns the root sheet set.
        /// </summary>
        private IAcSmSubset findSheeSubSettByPathinTree(string PathInTree)
        {
            string[] tokens = PathInTree.Split('\n');
            AcSmDatabase db = getDatabaseByName(tokens[1]);
            if (null == db)
            {
                return null;
            }
            IAcSmComponent o;
            IAcSmEnumComponent subsets = db.GetSheetSet().GetSheetEnumerator();
            for (int i = 2; i < tokens.Length; i++)
            {
                while ((o = subsets.Next()) != null)
                {
                    if (o is IAcSmSubset)
                    {
                        IAcSmSubset subSheetset = (IAcSmSubset)o;
                        if ((subSheetset.GetName() == tokens[i]))
                        {
                            if (i == tokens.Length - 1)
                            {
                                return subSheetset;
                            }
                            subsets = subSheetset.GetSheetEnumerator();
                            break;
                        }
                    }
                    else if (o is IAcSmSheet)
                    {
                        IAcSmSheet sheet = (IAcSmSheet)o;
                        if ((getSheetDisplayName(sheet) == tokens[i]) && (i == tokens.Length - 1))
                        {
                            return (sheet.GetOwner() as IAcSmSubset);
                        }
                    }
                }
            }
            return db.GetSheetSet();
        }

        /// <summary>
        /// Depth-first search for a sheet whose display name equals sName; when sFileName is
        /// non-empty its layout file must also match ignoring case, otherwise the first name match
        /// wins.
        /// </summary>
        private IAcSmSheet findSheetByName(IAcSmEnumComponent sheets,
            string sName,
            string sFileName)
        {
            IAcSmComponent o;
            while ((o = sheets.Next()) != null)
            {
                if (o is IAcSmSheet)
                {
                    IAcSmSheet sheet = (IAcSmSheet)o;
                    if (getSheetDisplayName(sheet) == sName)
                    {
                        if ("" != sFileName)
                        {
                            if (sheet.GetLayout().GetFileName().ToLower() == sFileName.ToLower())
                            {
                                return sheet;
                            }
                        }
                        else
                        {
                            return sheet;
                        }
                    }
                }
                else if (o is IAcSmSubset)
                {
                    IAcSmSubset subset = (IAcSmSubset)o;
                    IAcSmSheet sheet2 = findSheetByName(subset.GetSheetEnumerator(), sName, sFileName);
                    if (null != sheet2)
                    {
                        return sheet2;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Depth-first search for a sheet owning a view named sViewName. The category is checked
        /// only when the view has one and sCategoryName is non-empty; otherwise any category
        /// passes. An optional file name filter applies as in findSheetByName.
        /// </summary>
        private IAcSmSheet findSheetByViewAndCategory(IAcSmEnumComponent sheets,
            string sCategoryName,
            string sViewName,
            string sFileName)
        {
            IAcSmComponent o;
            while ((o = sheets.Next()) != null)
            {
                if (o is IAcSmSheet)
                {
                    IAcSmSheet sheet = (IAcSmSheet)o;
                    IAcSmEnumSheetView eviews = sheet.GetSheetViews().GetEnumerator();
                    IAcSmSheetView sviews;
                    while ((sviews = eviews.Next()) != null)
                    {
                        if (sviews.GetName() == sViewName)
                        {
                            bool bCatOk = false;
                            if ((null != sviews.GetCategory()) && (sCategoryName != ""))
                            {
                                if (sviews.GetCategory().GetName() == sCategoryName)
                                {
                                    bCatOk = true;
                                }
                            }
                            else
                            {
                                bCatOk = true;
                            }
                            if (bCatOk)
                            {
                                if ("" != sFileName)
                                {
                                    if (sheet.GetLayout().GetFileName().ToLower() == sFileName.ToLower())
                                    {
                                        return sheet;
                                    }
                                }
                                else
                                {
                                    return sheet;
                                }
                            }
                        }
                    }
                }
                else if (o is IAcSmSubset)
                {
                    IAcSmSubset subset = (IAcSmSubset)o;
                    IAcSmSheet sheet2 = findSheetByViewAndCategory(subset.GetSheetEnumerator(), sCategoryName, sViewName, sFileName);
                    if (null != sheet2)
                    {
                        return sheet2;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Returns the next document ID from m_iLastID, incremented first; IDs are unique for the
        /// lifetime of this instance.
        /// </summary>
        public IntPtr GetNextSheetSetID()
        {
            return new IntPtr((long)(m_iLastID += 1));
        }

        /// <summary>
        /// Must be called before the database is opened so OpenDatabase can recognise it and apply
        /// the read-only flag.
        /// </summary>
        public void CurrentSheetSetPostedToOpen(string Filename, bool bReadOnly)
        {
            m_DSTPostedToOpen = Filename;
            m_DSTPostedToOpenReadOnly = bReadOnly;
        }

        /// <summary>
        /// Must be called before the database is created; the ID is taken as the database
        /// document's ID and marks the creation phase until CreateDatabase clears it.
        /// </summary>
        public void SheetSetPostedToCreate(IntPtr sheetID, string Filename)
        {
            m_DSTPostedToCreate = Filename;
            m_DSTPostedToCreateID = sheetID;
        }

        /// <summary>
        /// Opens a sheet's DMS document through the reference stored under its SheetID; returns
        /// true only when the client reports 0, and false for null sheets, unmanaged databases or
        /// sheets without SheetID. Any change the client makes to bReadOnly is not passed back.
        /// </summary>
        private bool openSheetReferenceAsNewDocument(IAcSmSheet sheet, bool bReadOnly)
        {
            odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_TRACE, "SheetSetMgr.openSheetReferenceAsNewDocument");
            if (null != sheet)
            {
                string id = sheet.GetDatabase().GetObjectId().GetHandle();
                if (false == m_ManagedDatabases.Contains(id))
                {
                    return false;
                }
                SheetSetDBDescriptor descr = m_ManagedDatabases[id] as SheetSetDBDescriptor;
                var SheetPropObj = sheet.GetCustomPropertyBag().GetProperty("SheetID");
                if (null != SheetPropObj && null != SheetPropObj.GetValue())
                {

                    UInt64 sheetID = UInt64.Parse(SheetPropObj.GetValue().ToString());

                    uint iOpenRet = odmaClient.OpenReferenceAsNewDocument(descr.dbDocumentID, sheetID, sheet.GetLayout().GetFileName(), ref bReadOnly);
                    if (0 == iOpenRet)
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        public bool OpenSheetByPathInTree(string PathInTree, bool bReadOnly)
        {
            IAcSmSheet sheetForOpen = findSheetByPathinTree(PathInTree);
            return openSheetReferenceAsNewDocument(sheetForOpen, bReadOnly);
        }

        /// <summary>
        /// The description is scanned for a .dwg file name that narrows the match when several
        /// sheets share a display name.
        /// </summary>
        public bool OpenSheetBySheetName(string sDatabaseName,
            string sSheetName,
            bool bReadOnly,
            string sDescr)
        {
            AcSmDatabase db = getDatabaseByName(sDatabaseName);
            if (null == db)
            {
                return false;
            }
            IAcSmSheet sheet = findSheetByName(db.GetSheetSet().GetSheetEnumerator(),
                                                sSheetName,
                                                findFileNameInDescription(sDescr));
            return openSheetReferenceAsNewDocument(sheet, bReadOnly);
        }

        public bool OpenSheetByCategoryAndView(string sDatabaseName,
            string sCategoryName,
            string sViewName,
            bool bReadOnly,
            string sDescr)
        {
            AcSmDatabase db = getDatabaseByName(sDatabaseName);
            if (null == db)
            {
                return false;
            }
            IAcSmSheet sheet = findSheetByViewAndCategory(db.GetSheetSet().GetSheetEnumerator(),
                                                        sCategoryName,
                                                        sViewName,
                                                        findFileNameInDescription(sDescr));
            return openSheetReferenceAsNewDocument(sheet, bReadOnly);

        }

        public bool IsManagedDatabse(string sDatabaseName)
        {
            return (null != getDatabaseByName(sDatabaseName));
        }

        /// <summary>
        /// Null-safe check of whether a database's handle is in the managed table.
        /// </summary>
        internal bool IsManagedDatabse(AcSmDatabase db)
        {
            if( null == db ) {
                return false;
            }
            string id = db.GetObjectId().GetHandle();
            return m_ManagedDatabases.Contains(id);
        }

        /// <summary>
        /// Records one pending file-to-ODMAID pair for the next AddSheet; the path is lowercased
        /// here because getODMAIDfromDefferedToAttach compares it against a lowercased name.
        /// </summary>
        public void AddFileNameToODMAidPair(string sFilePathName,
           string sODMAid)
        {
            m_sImportLayoutODMAID = sODMAid;
            m_sImportLayoutPath = sFilePathName.ToLower();
        }

        /// <summary>
        /// Sets the subset's new-sheet location to sNewPath, then writes ODMAID and Dms Location
        /// only if the folder lookup returns ODMACL_OK. With bChangeNested, recurses into directly
        /// owned subsets only; sheets are left unchanged.
        /// </summary>
        private void SetPathForSheetSubset(IAcSmSubset sheetset, string sNewPath, string sFolderODMAId, bool bChangeNested)
        {
            var NewSheetLocation = new AcSmFileReferenceClass() as IAcSmFileReference;
            NewSheetLocation.InitNew(sheetset.GetDatabase());
            NewSheetLocation.SetFileName(sNewPath);
            sheetset.SetNewSheetLocation(NewSheetLocation);
            StringBuilder sDmsFolder = new StringBuilder(255);
            sDmsFolder.Append("ODM_PW_MONIKER");
            if ((uint)(odmaClient.ErrorCodes.ODMACL_OK) == odmaClient.odmaFolderGetInfo(sFolderODMAId, (Int32)odmaClient.DocumentInfo.DOCUMENT_MONIKER, sDmsFolder, 255))
            {
                SetProperty(sheetset, DmsPropertyFlags, "ODMAID", sFolderODMAId);
                SetProperty(sheetset, DmsPropertyFlags, "Dms Location", sDmsFolder.ToString());
            }
            if (bChangeNested == true)
            {
                object[] sheets;
                sheetset.GetDirectlyOwnedObjects(out sheets);
                foreach (var sheet in sheets)
                {
                    IAcSmSubset subset = (sheet as IAcSmSubset);
                    if (subset != null)
                    {
                        SetPathForSheetSubset(subset, sNewPath, sFolderODMAId, bChangeNested);
                    }
                }
            }
        }

        /// <summary>
        /// A path ending in :: targets LastCreatedSheetset, which must be owned by the subset named
        /// by the path with :: removed; empty arguments are then filled from the parent's new-sheet
        /// location and from the nearest ancestor holding ODMAID. Otherwise the subset is found by
        /// path.
        /// </summary>
        public void SetPathForSheetSubset(string PathInTree,
                                              string sNewPath,
                                              string sFolderODMAId,
                                              bool bChangeNested)
        {
            IAcSmSubset sheetset = null;
            if (true == PathInTree.EndsWith("::"))
            {
                if (null == this.LastCreatedSheetset)
                {
                    return;
                }
                IAcSmSubset s = findSheeSubSettByPathinTree(PathInTree.Replace("::", ""));
                if (this.LastCreatedSheetset.GetOwner() != s)
                {
                    //parent has different type
                    return;
                }
                else
                {
                    if (String.IsNullOrEmpty(sNewPath))
                    {
                        sNewPath = s.GetNewSheetLocation().GetFileName();
                    }
                    if (String.IsNullOrEmpty(sFolderODMAId))
                    {
                        AcSmCustomPropertyValue sParentSheetSetProp = null;
                        // Walks up owners until a subset has an ODMAID property; the walk stops on
                        // the first property found even if its value is null, in which case
                        // sFolderODMAId stays empty.
                        while (sParentSheetSetProp == null && s != null)
                        {
                            sParentSheetSetProp = s.GetCustomPropertyBag().GetProperty("ODMAID");
                            s = s.GetOwner() as IAcSmSubset;
                        }
                        if (null != sParentSheetSetProp && null != sParentSheetSetProp.GetValue())
                        {
                            sFolderODMAId = sParentSheetSetProp.GetValue().ToString();
                        }
                    }
                    sheetset = this.LastCreatedSheetset;
                }
            }
            else
            {
                sheetset = findSheeSubSettByPathinTree(PathInTree);
            }

            if (null == sheetset)
            {
                return;
            }
            AcSmDatabase db = sheetset.GetDatabase();
            try
            {
                // Locks only when the database is currently unlocked; the finally block calls
                // UnlockDb in every case.
                if (AcSmLockStatus.AcSmLockStatus_UnLocked == db.GetLockStatus())
                {
                    db.LockDb(db);
                }
                SetPathForSheetSubset(sheetset, sNewPath, sFolderODMAId, bChangeNested);
            }
            finally
            {
                db.UnlockDb(db, true);
            }
        }
        /// <summary>
        /// Writes TemplateODMAID on the subset and, with bChangeNested, on every nested subset
        /// through recursion.
        /// </summary>
        internal void SetTemplateForSheetSubset(IAcSmSubset sheetset,
                                              string sTemplateODMAId,
                                              bool bChangeNested)
        {
            SetProperty(sheetset, DmsPropertyFlags, "TemplateODMAID", sTemplateODMAId);

            if (bChangeNested == true)
            {
                object[] sheets;
                sheetset.GetDirectlyOwnedObjects(out sheets);
                foreach (var sheet in sheets)
                {
                    IAcSmSubset subset = (sheet as IAcSmSubset);
                    if (subset != null )
                    {
                        SetTemplateForSheetSubset(subset, sTemplateODMAId, bChangeNested);
                    }
                }
            }

        }
        /// <summary>
        /// Same target selection as the path overload of SetPathForSheetSubset, but an empty
        /// template ID is inherited from the nearest ancestor with a TemplateODMAID property.
        /// </summary>
        public void SetTemplateForSheetSubset(string PathInTree,
                                              string sTemplateODMAId,
                                              bool bChangeNested)
        {
            IAcSmSubset sheetset = null;
            if (true == PathInTree.EndsWith("::"))
            {
                if (null == this.LastCreatedSheetset)
                {
                    return;
                }
                IAcSmSubset s = findSheeSubSettByPathinTree(PathInTree.Replace("::", ""));
                if (this.LastCreatedSheetset.GetOwner() != s)
                {
                    //parent has different type
                    return;
                }
                else
                {
                    if (String.IsNullOrEmpty(sTemplateODMAId))
                    {
                        AcSmCustomPropertyValue sParentSheetSetProp = null;
                        while (sParentSheetSetProp == null && s != null)
                        {
                            sParentSheetSetProp = s.GetCustomPropertyBag().GetProperty("TemplateODMAID");
                            s = s.GetOwner() as IAcSmSubset;
                        }
                        if (null != sParentSheetSetProp && null != sParentSheetSetProp.GetValue())
                        {
                            sTemplateODMAId = sParentSheetSetProp.GetValue().ToString();
                        }
                    }
                    sheetset = this.LastCreatedSheetset;
                }
            }
            else
            {
                sheetset = findSheeSubSettByPathinTree(PathInTree);
            }

            if (null == sheetset)
            {
                return;
            }
            AcSmDatabase db = sheetset.GetDatabase();
            try
            {
                if (AcSmLockStatus.AcSmLockStatus_UnLocked == db.GetLockStatus())
                {
                    db.LockDb(db);
                }
                SetTemplateForSheetSubset(sheetset, sTemplateODMAId, bChangeNested);
            }
            finally
            {
                db.UnlockDb(db, true);
            }
        }

        /// <summary>
        /// Binds a fresh ID to a locally opened document path and records it in the database
        /// descriptor's usedDocumentIDs, which CloseDatabase closes through CloseUsedDocuments; for
        /// unmanaged databases only the ID binding happens.
        /// </summary>
        internal void AddCurrentDocumentToDatabase(AcSmDatabase db, string sDocumentPath)
        {
            IntPtr id = GetNextSheetSetID();
            odmaClient.currentDocumentSetID(id, sDocumentPath);
            DmsOnOffCommandHandler.RaiseCanExecuteChanged();
            string id1 = db.GetObjectId().GetHandle();
            if (true == m_ManagedDatabases.Contains(id1))
            {
                SheetSetDBDescriptor descr = m_ManagedDatabases[id1] as SheetSetDBDescriptor;
                if(false == descr.usedDocumentIDs.Contains(id))
                {
                    descr.usedDocumentIDs.Add( id );
                }
            }
        }
        /// <summary>
        /// Downloads the subset's DMS template and points its default template layout at the local
        /// copy. Nothing happens when the subset prompts for a template, when a local copy exists
        /// and bUpdateCopy is false, or when no TemplateODMAID is set.
        /// </summary>
        public void FetchDefaultTemplate(string PathInTree, bool bUpdateCopy)
        {
            odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_TRACE, "SheetSetMgr.FetchDefaultTemplate");
            IAcSmSubset subset = findSheeSubSettByPathinTree(PathInTree);
            if (null == subset)
            {
                return;
            }
            if (true == subset.GetPromptForDwt())
            {
                return;
            }
            if (false == bUpdateCopy && true == File.Exists(subset.GetDefDwtLayout().GetFileName()))
            {
                return;
            }
            AcSmCustomPropertyValue sParentSheetSetProp = subset.GetCustomPropertyBag().GetProperty("TemplateODMAID");
            if (null == sParentSheetSetProp || null == sParentSheetSetProp.GetValue())
            {
                return;
            }
            StringBuilder buff = new StringBuilder(255);
            odmaClient.DocumentOpenMode sOpenMode = odmaClient.DocumentOpenMode.DOCUMENTOPEN_ReadOnly;
            // The template is opened read-only; on success its local path is recorded against the
            // database before the layout reference is rewritten under lock.
            uint openRes = odmaClient.documentOpen(sParentSheetSetProp.GetValue().ToString(), buff, 255, 16,
                ref sOpenMode, odmaClient.DocumentType.DOCUMENTTYPE_Default);
            if (0 == openRes)
            {
                AddCurrentDocumentToDatabase(subset.GetDatabase(), buff.ToString());
                try
                {
                    subset.GetDatabase().LockDb(subset.GetDatabase());
                    AcSmAcDbLayoutReference layoutRef = subset.GetDefDwtLayout();
                    layoutRef.SetFileName(buff.ToString());
                    subset.SetDefDwtLayout(layoutRef);
                }
                finally
                {
                    subset.GetDatabase().UnlockDb(subset.GetDatabase(), true);
                }
            }
        }

        /// <summary>
        /// Returns template layout name followed by the DMS moniker in parentheses, or an empty
        /// string when no template ID exists, the lookup fails, or the subset prompts for a
        /// template and bIgnoreDisabledDwt is false.
        /// </summary>
        public string getTemplateLocation(string PathInTree, bool bIgnoreDisabledDwt)
        {
            IAcSmSubset subset = findSheeSubSettByPathinTree(PathInTree);
            if (null == subset)
            {
                return "";
            }
            AcSmCustomPropertyValue sParentSheetSetProp = subset.GetCustomPropertyBag().GetProperty("TemplateODMAID");
            if (null == sParentSheetSetProp || null == sParentSheetSetProp.GetValue() || ((true == subset.GetPromptForDwt()) && (false == bIgnoreDisabledDwt)))
            {
                return "";
            }
            StringBuilder sDmsFolder = new StringBuilder(255);
            sDmsFolder.Append("ODM_PW_MONIKER");
            if ((uint)(odmaClient.ErrorCodes.ODMACL_OK) == odmaClient.odmaDocumentGetInfo(sParentSheetSetProp.GetValue().ToString(), (Int32)odmaClient.DocumentInfo.DOCUMENT_MONIKER, sDmsFolder, 255))
            {
                return subset.GetDefDwtLayout().GetName() + "(" + sDmsFolder.ToString() + ")";
            }
            else
            {
                return "";
            }
        }

        /// <summary>
        /// Resolves a subset's DMS location in order: stored Dms Location property, then the
        /// moniker of its ODMAID folder, then the folder found from its new-sheet location path;
        /// returns an empty string when all fail.
        /// </summary>
        public string getSubsetLocation(string PathInTree)
        {
            IAcSmSubset subset = findSheeSubSettByPathinTree(PathInTree);
            if (null == subset)
            {
                return "";
            }
            AcSmCustomPropertyValue sheetSetProp = subset.GetCustomPropertyBag().GetProperty("Dms Location");
            if (null == sheetSetProp || null == sheetSetProp.GetValue())
            {
                sheetSetProp = subset.GetCustomPropertyBag().GetProperty("ODMAID");
                if (null != sheetSetProp)
                {
                    StringBuilder sDmsFolder = new StringBuilder(255);
                    sDmsFolder.Append("ODM_PW_MONIKER");
                    if ((uint)(odmaClient.ErrorCodes.ODMACL_OK) == odmaClient.odmaFolderGetInfo(sheetSetProp.GetValue().ToString(), (Int32)odmaClient.DocumentInfo.DOCUMENT_MONIKER, sDmsFolder, 255))
                    {
                        return sDmsFolder.ToString();
                    }
                }
                // A trailing backslash is appended before the path is mapped to a directory ID; an
                // ID of 0 is treated as no match.
                string sBrcode = subset.GetNewSheetLocation().GetFileName() + "\\";
                int iDirectoryId = SheetSetProcessor.GetDirectoryIdFromPath(sBrcode);
                StringBuilder sOdmaFolder = new StringBuilder(255);
                if (0 != iDirectoryId && true == odmaClient.odmaGetFolderODMAID(iDirectoryId, sOdmaFolder, sOdmaFolder.Capacity))
                {
                    StringBuilder sDmsFolder = new StringBuilder(255);
                    sDmsFolder.Append("ODM_PW_MONIKER");
                    if ((uint)(odmaClient.ErrorCodes.ODMACL_OK) == odmaClient.odmaFolderGetInfo(sOdmaFolder.ToString(), (Int32)odmaClient.DocumentInfo.DOCUMENT_MONIKER, sDmsFolder, 255))
                    {
                        return sDmsFolder.ToString();
                    }
                }
                return "";
            }
            return (sheetSetProp.GetValue().ToString());
        }

        /// <summary>
        /// Returns the DMS moniker of the sheet's document, or an empty string when the sheet or
        /// its ODMAID cannot be found; a failing info call is not checked here.
        /// </summary>
        public string getSheetLocation(string PathInTree)
        {
            IAcSmSheet sheet = findSheetByPathinTree(PathInTree);
            if (null == sheet)
            {
                return "";
            }
            string sODMAId = this.GetSheetODMAID(sheet);
            if ("" == sODMAId)
            {
                return "";
            }
            StringBuilder path = new StringBuilder(255);
            path.Append("ODM_PW_MONIKER");
            odmaClient.odmaDocumentGetInfo(sODMAId, (Int32)odmaClient.DocumentInfo.DOCUMENT_MONIKER, path, 255);
            return path.ToString();
        }

        /// <summary>
        /// Reports the read-only attribute of the sheet's local layout file; File.GetAttributes
        /// throws when that file does not exist.
        /// </summary>
        public bool isSheetFileReadOnly(string PathInTree)
        {
            IAcSmSheet sheet = findSheetByPathinTree(PathInTree);
            if (null == sheet)
            {
                return false;
            }
            FileAttributes fileAttr = File.GetAttributes(sheet.GetLayout().GetFileName());
            return FileAttributes.ReadOnly == (fileAttr & FileAttributes.ReadOnly);
        }
 
        public string getTemplateODMAID(string PathInTree)
        {
            IAcSmSubset subset = findSheeSubSettByPathinTree(PathInTree);
            if (null == subset)
            {
                return "";
            }
            AcSmCustomPropertyValue sParentSheetSetProp = subset.GetCustomPropertyBag().GetProperty("TemplateODMAID");
            if (null == sParentSheetSetProp || null == sParentSheetSetProp.GetValue())
            {
                return "";
            }
            return sParentSheetSetProp.GetValue().ToString();
        }

        public string getSubsetODMAID(string PathInTree)
        {
            IAcSmSubset subset = findSheeSubSettByPathinTree(PathInTree);
            if (null == subset)
            {
                return "";
            }
            AcSmCustomPropertyValue sparentODMAId = subset.GetCustomPropertyBag().GetProperty("ODMAID");
            if (null == sparentODMAId || null == sparentODMAId.GetValue())
            {
                return "";
            }
            return sparentODMAId.GetValue().ToString();
        }
        /// <summary>
        /// Closes by sheet set name without deleting the DMS document; unknown names do nothing.
        /// </summary>
        public void CloseDatabase(string sDatabaseName)
        {
            AcSmDatabase db = getDatabaseByName(sDatabaseName);
            if (null != db)
            {
                CloseDatabase(db, false);
            }
        }
        /// <summary>
        /// Closes by name and deletes the database's DMS document instead of closing it.
        /// </summary>
        public void CloseDeleteDatabase(string sDatabaseName)
        {
            AcSmDatabase db = getDatabaseByName(sDatabaseName);
            if (null != db)
            {
                CloseDatabase(db, true);
            }
        }
        /// <summary>
        /// Indexes all databases open in the sheet set manager, not only managed ones; an index
        /// past the end does nothing, and CloseDatabase ignores unmanaged entries.
        /// </summary>
        public void CloseDatabaseByIndex(int iDBIndex)
        {
            IAcSmEnumDatabase eDatabases = m_SSM.GetDatabaseEnumerator() ;
            AcSmDatabase db;
            ArrayList dblist = new ArrayList();
            while ((db = eDatabases.Next()) != null)
            {
                dblist.Add(db);
            }
            if (dblist.Count > iDBIndex)
            {
                CloseDatabase(dblist[iDBIndex] as AcSmDatabase, false);
            }
        }
        /// <summary>
        /// Returns IntPtr.Zero when the name does not resolve to a managed database.
        /// </summary>
        public IntPtr getDatabaseDocumentID(string sDatabaseName)
        {
            AcSmDatabase db = getDatabaseByName(sDatabaseName);
            if (null == db)
            {
                return IntPtr.Zero;
            }
            string id = db.GetObjectId().GetHandle();
            if (true == m_ManagedDatabases.Contains(id))
            {
                SheetSetDBDescriptor descr = m_ManagedDatabases[id] as SheetSetDBDescriptor;
                return descr.dbDocumentID;
            }
            return IntPtr.Zero;
        }
        /// <summary>
        /// Sends an ON or OFF command string to the ODMA client for the database document;
        /// CorrectDocumentPaths switches it on and UnRegisterDatabase switches it off. Unmanaged
        /// databases are ignored.
        /// </summary>
        internal void SetReadOnlyForInaccessibleSheets(AcSmDatabase db, bool bSet)
        {
            odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_TRACE, "SheetSetMgr.SetReadOnlyForInaccessibleSheets");
            string id = db.GetObjectId().GetHandle();
            if (true == m_ManagedDatabases.Contains(id))
            {
                SheetSetDBDescriptor descr = m_ManagedDatabases[id] as SheetSetDBDescriptor;
                if (true == bSet)
                {
                    odmaClient.documentSetInfo(descr.dbDocumentID, (Int32)odmaClient.DocumentInfo.DOCUMENT_MONIKER, "DOC_METHOD_SET_RO_FOR_NA_REF=ON");
                }
                else
                {
                    odmaClient.documentSetInfo(descr.dbDocumentID, (Int32)odmaClient.DocumentInfo.DOCUMENT_MONIKER, "DOC_METHOD_SET_RO_FOR_NA_REF=OFF");
                }
            }
        }
        public void SetReadOnlyForInaccessibleSheets(string sDatabaseName, bool bSet)
        {
            AcSmDatabase db = getDatabaseByName(sDatabaseName);
            if (null != db)
            {
                SetReadOnlyForInaccessibleSheets(db,bSet);
            }
        }
        /// <summary>
        /// Empty string when the database is unknown or has no alternate page setup file; otherwise
        /// SheetSetProcessor's DMS location for that file.
        /// </summary>
        public string getPageSetupLocation(string sDatabaseName)
        {
            AcSmDatabase db = getDatabaseByName(sDatabaseName);
            if (null == db)
            {
                return "";
            }
            IAcSmFileReference f = db.GetSheetSet().GetAltPageSetups();
            if (null == f)
            {
                return "";
            }
            return SheetSetProcessor.GetFileDMSLocation(f.GetFileName());
        }
        /// <summary>
        /// Formats as block name followed by DMS location in parentheses, or an empty string when
        /// the block or its DMS location is missing.
        /// </summary>
        public string getLabelBlockLocation(string sDatabaseName)
        {
            AcSmDatabase db = getDatabaseByName(sDatabaseName);
            if (null == db)
            {
                return "";
            }
            IAcSmAcDbBlockRecordReference f = db.GetSheetSet().GetDefLabelBlk();
            if (null == f)
            {
                return "";
            }
            string sBrcode = SheetSetProcessor.GetFileDMSLocation(f.GetFileName());
            if (sBrcode.Length > 0)
                return f.GetName() + "(" + sBrcode + ")";
            else
                return "";
        }
        /// <summary>
        /// Concatenates every callout block as name(location); with a trailing semicolon, falling
        /// back to the local file name when no DMS location exists; e.g. two blocks give
        /// A(loc);B(C:\b.dwg);.
        /// </summary>
        public string getCalloutBlocksLocations(string sDatabaseName)
        {
            string sReturnValue = "";
            AcSmDatabase db = getDatabaseByName(sDatabaseName);
            if (null == db)
            {
                return "";
            }
            IAcSmCalloutBlocks callout_blocks = db.GetSheetSet().GetCalloutBlocks();
            if (null == callout_blocks)
            {
                return "";
            }
            IAcSmEnumAcDbBlockRecordReference f = callout_blocks.GetEnumerator();
            IAcSmAcDbBlockRecordReference ff = null;
            while ((ff = f.Next()) != null)
            {
                string sBrcode = SheetSetProcessor.GetFileDMSLocation(ff.GetFileName());
                if (sBrcode.Length > 0)
                    sReturnValue += ff.GetName() + "(" + sBrcode + ");";
                else
                    sReturnValue += ff.GetName() + "(" + ff.GetFileName() + ");";
            }

            return sReturnValue;
        }
        /// <summary>
        /// Falls back to DWFx when the database or its publish options are missing; otherwise casts
        /// the stored eplot format to PublishFormat.
        /// </summary>
        public PublishFormat getSheetSetPublishFormat(string sDatabaseName)
        {
            AcSmDatabase db = getDatabaseByName(sDatabaseName);
            if (null == db)
            {
                return PublishFormat.DWFx;
            }
            AcSmPublishOptionsClass pOptions = db.GetSheetSet().GetPublishOptions() as AcSmPublishOptionsClass;
            if (null == pOptions)
            {
                return PublishFormat.DWFx;
            }
            return (PublishFormat)pOptions.GetEplotFormat();
        }
        /// <summary>
        /// Counts sheet set custom properties whose flags include CUSTOM_SHEET_PROP; returns 0 for
        /// unknown databases.
        /// </summary>
        public int getSheetPropertiesCount(string sDatabaseName)
        {
            AcSmDatabase db = getDatabaseByName(sDatabaseName);
            if (null == db)
            {
                return 0;
            }
            IAcSmEnumProperty eproperties = db.GetSheetSet().GetCustomPropertyBag().GetPropertyEnumerator();
            AcSmCustomPropertyValue sheetProp = null;
            string key = null;
            eproperties.Next(ref key, ref sheetProp);
            int iCount = 0;
            while (null != sheetProp)
            {
                if (PropertyFlags.CUSTOM_SHEET_PROP == (sheetProp.GetFlags() & PropertyFlags.CUSTOM_SHEET_PROP))
                {
                    iCount++;
                }
                // Key and value are reset before each Next so that the loop ends once Next stops
                // supplying a property instead of reusing the previous one.
                sheetProp = null;
                key = null;
                eproperties.Next(ref key, ref sheetProp);
            }
            return iCount;
        }

        /// <summary>
        /// Returns the database document's moniker followed by the database version in parentheses,
        /// or an empty string if the lookup fails or yields nothing.
        /// </summary>
        public string getDatabaseLocationWithVersion(string sDatabaseName)
        {
            AcSmDatabase db = getDatabaseByName(sDatabaseName);
            if (null == db)
            {
                return "";
            }
            string id = db.GetObjectId().GetHandle();
            if (false == m_ManagedDatabases.Contains(id))
            {
                return "";
            }
            SheetSetDBDescriptor descr = m_ManagedDatabases[id] as SheetSetDBDescriptor;
            StringBuilder sDmsFolder = new StringBuilder(255);
            sDmsFolder.Append("ODM_PW_MONIKER");
            if ((uint)(odmaClient.ErrorCodes.ODMACL_OK) == odmaClient.documentGetInfo(descr.dbDocumentID, (Int32)odmaClient.DocumentInfo.DOCUMENT_MONIKER, sDmsFolder, 255) && sDmsFolder.Length > 0)
            {
                return sDmsFolder + " (" + db.GetDbVersion() + ")";
            }
            else
            {
                return "";
            }
        }
        /// <summary>
        /// Returns the layout name followed by the DMS moniker of the sheet's document in
        /// parentheses, or an empty string on any missing step.
        /// </summary>
        public string getSheetLayoutLocation(string sSheetPath)
        {
            IAcSmSheet sheet = findSheetByPathinTree(sSheetPath);
            if (null == sheet)
            {
                return "";
            }
            string sODMAId = this.GetSheetODMAID(sheet);
            if ("" == sODMAId)
            {
                return "";
            }
            StringBuilder path = new StringBuilder(255);
            path.Append("ODM_PW_MONIKER");
            if ((uint)(odmaClient.ErrorCodes.ODMACL_OK) == (uint)(odmaClient.odmaDocumentGetInfo(sODMAId, (Int32)odmaClient.DocumentInfo.DOCUMENT_MONIKER, path, 255)))
            {
                return sheet.GetLayout().GetName() + "(" + path.ToString() + ")";
            }
            else
            {
                return "";
            }
        }
        /// <summary>
        /// Re-points a sheet's reference to another DMS document under the same SheetID. With no
        /// new ODMAID and no DMS location for the current layout, the Dms Location property is
        /// cleared and the reference detached. Otherwise the new ODMAID must answer an info query
        /// before anything changes.
        /// </summary>
        public void setNewLayoutForSheet(string sSheetPath,
                                            string sLayoutODMAID,
                                            string sNewLayoutPath)
        {
            IAcSmSheet sheet = findSheetByPathinTree(sSheetPath);
            if (null == sheet)
            {
                return;
            }
            string sDbID = sheet.GetDatabase().GetObjectId().GetHandle();
            if (false == m_ManagedDatabases.Contains(sDbID))
            {
                return;
            }
            SheetSetDBDescriptor descr = m_ManagedDatabases[sDbID] as SheetSetDBDescriptor;
            var SheetPropObj = sheet.GetCustomPropertyBag().GetProperty("SheetID");
            if (null == SheetPropObj || null == SheetPropObj.GetValue())
            {
                return;
            }
            UInt64 sheetID = 0;
            // A missing or non-numeric SheetID ends the call without changes.
            if (false == UInt64.TryParse(SheetPropObj.GetValue() as string, out sheetID))
            {
                return;
            }
            if (sLayoutODMAID.Length == 0 && SheetSetProcessor.GetFileDMSLocation(sheet.GetLayout().GetFileName()).Length == 0)
            {
                try
                {
                    descr.Database.LockDb(descr.Database);
                    SetProperty(sheet, DmsPropertyFlags, "Dms Location", "");
                }
                finally
                {
                    descr.Database.UnlockDb(descr.Database, true);
                }
                DeleteSheet(descr.Database, sheet);
                return;
            }
            StringBuilder DmsLoc = new StringBuilder(255);
            DmsLoc.Append("ODM_PW_MONIKER");
            if ((uint)(odmaClient.ErrorCodes.ODMACL_OK) != (uint)(odmaClient.odmaDocumentGetInfo(sLayoutODMAID, (Int32)odmaClient.DocumentInfo.DOCUMENT_MONIKER, DmsLoc, 255)))
            {
                return;
            }
            // The old reference is detached before the new one is attached under the same sheet
            // ID, so only one reference exists for that ID afterwards.
            DeleteSheet(descr.Database, sheet);
            odmaClient.documentReferenceAttach(descr.dbDocumentID, sLayoutODMAID, sheetID, odmaClient.OdmaReferenceType.REFERENCETYPE_Sheet, 0, 0);
            try
            {
                descr.Database.LockDb(descr.Database);
                SetProperty(sheet, DmsPropertyFlags, "Dms Location", DmsLoc.ToString());
                SetProperty(sheet, DmsPropertyFlags, "SheetID", sheetID.ToString());
            }
            finally
            {
                descr.Database.UnlockDb(descr.Database, true);
            }
            odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "Existing sheet:" + sNewLayoutPath + "(" + sLayoutODMAID + ")");
            odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "Is referenced as " + sheetID.ToString() + "refelm");
            StringBuilder modukeName = new StringBuilder(255);
            odmaClient.documentReferenceOpen(descr.dbDocumentID, sNewLayoutPath, modukeName, modukeName.Capacity,
                sheetID, IntPtr.Zero, 0, odmaClient.OdmaReferenceType.REFERENCETYPE_Sheet, (false), (false), (false), (false));
        }

        /// <summary>
        /// True when any managed database document's ODMAID, read through documentGetIDAndPath,
        /// equals sODMAID exactly.
        /// </summary>
        public bool ODMAIdIsManagedDatabase(string sODMAID)
        {
            foreach (SheetSetDBDescriptor db in m_ManagedDatabases.Values)
            {
                StringBuilder odmaId = new StringBuilder(255);
                StringBuilder path = new StringBuilder(255);
                if (0 == odmaClient.documentGetIDAndPath(db.dbDocumentID, odmaId, 255, path, 255) && odmaId.ToString() == sODMAID)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Returns the local file name only for managed databases; otherwise an empty string.
        /// </summary>
        public string getDatabasePath(string sDatabaseName)
        {
            AcSmDatabase db = getDatabaseByName(sDatabaseName);
            if (null == db)
            {
                return "";
            }
            string dbID = db.GetObjectId().GetHandle();
            if( false == m_ManagedDatabases.Contains(dbID)) {
                return "";
            }
            return db.GetFileName();
        }

        /// <summary>
        /// Matches descriptors by stored file name ignoring case; descriptors created here store
        /// the name lowercased.
        /// </summary>
        public SheetSetDBDescriptor getDatabaseDescrByFilePath(string sDatabasePath)
        {
            foreach (SheetSetDBDescriptor di in m_ManagedDatabases.Values)
            {
                if (di.FileName.ToLower() == sDatabasePath.ToLower())
                {
                    return di;
                }
            }
            return null;
        }

        public SheetSetDBDescriptor getDatabaseDescrByAcSmDatabase(AcSmDatabase db)
        {
            string id = db.GetObjectId().GetHandle();
            if (true == m_ManagedDatabases.Contains(id))
            {
                return m_ManagedDatabases[id] as SheetSetDBDescriptor;
            }
            return null;
        }

        public SheetSetDBDescriptor getDatabaseDescrByName(string sDatabaseName)
        {
            AcSmDatabase db = getDatabaseByName(sDatabaseName);
            if (null == db)
            {
                return null;
            }
            string id = db.GetObjectId().GetHandle();
            if (true == m_ManagedDatabases.Contains(id))
            {
                return m_ManagedDatabases[id] as SheetSetDBDescriptor;
            }
            return null;
        }

        public void setTileBlockUpdater(IDWGTitleblockUpdater updater)
        {
            this.m_TbUpdater = updater;
        }

        /// <summary>
        /// Runs a SheetSetIterator with a SheetTbUpdater for the chosen update type and returns
        /// true in every case; the updater presence is checked by the public overload and by
        /// updateTBsInSheet.
        /// </summary>
        internal bool updateTBsInDatabase(AcSmDatabase db, TBUpdateType type)
        {
            SheetSetIterator iter = new SheetSetIterator(db,
                                                        null,
                                                        new SheetTbUpdater(this, type),
                                                        null);
            return true;
        }

        /// <summary>
        /// Returns false without updating when no title block updater is set, the name is empty, or
        /// the name does not resolve to a managed database.
        /// </summary>
        public bool updateTBsInDatabase(string sDatabaseName, TBUpdateType type)
        {
            if (null == this.m_TbUpdater || "" == sDatabaseName)
            {
                return false;
            }
            AcSmDatabase db = getDatabaseByName(sDatabaseName);
            if (null == db)
            {
                return false;
            }
            string id = db.GetObjectId().GetHandle();
            if (false == m_ManagedDatabases.Contains(id))
            {
                return false;
            }
            return updateTBsInDatabase(db, type);
        }

        /// <summary>
        /// Requires an updater, a resolvable ODMAID and a layout file name; the result is whatever
        /// the updater returns.
        /// </summary>
        internal bool updateTBsInSheet(IAcSmSheet sheet, TBUpdateType type)
        {
            if (null == this.m_TbUpdater || null == sheet)
            {
                return false;
            }
            string sODMAId = GetSheetODMAID(sheet);
            string sLayoutFileName = sheet.GetLayout().GetFileName();
            if (sODMAId == "" || sLayoutFileName == "")
            {
                return false;
            }
            return this.m_TbUpdater.UpdateTitleblocks(sLayoutFileName, sODMAId, type);
        }
        public bool updateTBsInSheet(string sSheetPath, TBUpdateType type)
        {
            if (null == this.m_TbUpdater || "" == sSheetPath)
            {
                return false;
            }
            IAcSmSheet sheet = findSheetByPathinTree(sSheetPath);
            return updateTBsInSheet(sheet, type);
        }

        /// <summary>
        /// Controls whether OpenDatabase refreshes title blocks right after registering a database.
        /// </summary>
        public void setNeedUpdateTbOnOpen(bool bNeedUpdateTbOnOpen)
        {
            m_needUpdateTitleBlocksOnOpen = bNeedUpdateTbOnOpen;
        }

        /// <summary>
        /// Creates a DMS document from a local file and places it in the DMS folder mapped from the
        /// file's local directory, as folder path plus backslash plus folder name. Returns the
        /// saved document's ODMA path, or an empty string when creation, folder lookup or folder
        /// info fails.
        /// </summary>
        internal string ImportDocument(string documentPath, string name, bool leaveCheckedOut)
        {
            StringBuilder newDocPath = new StringBuilder(255);
            uint iRC = odmaClient.NewDocument(newDocPath, 16u, null, documentPath);
            if (iRC != (uint)odmaClient.ErrorCodes.ODMACL_OK)
            {
                return "";
            }

            int iDirectoryId = SheetSetProcessor.GetDirectoryIdFromPath(documentPath);

            StringBuilder sOdmaFolder = new StringBuilder(255);
            if (false == odmaClient.odmaGetFolderODMAID(iDirectoryId, sOdmaFolder, 255))
            {
                return "";
            }

            StringBuilder sFolderName = new StringBuilder(255);
            iRC = odmaClient.odmaFolderGetInfo(sOdmaFolder.ToString(), (Int32)odmaClient.DocumentInfo.DOCUMENT_FILEPATH, sFolderName, 255);
            if (0 != iRC)
            {
                return "";
            }
            StringBuilder sFolderDescription = new StringBuilder(255);
            iRC = odmaClient.odmaFolderGetInfo(sOdmaFolder.ToString(), (Int32)odmaClient.DocumentInfo.DOCUMENT_NAME, sFolderDescription, 255);
            if (0 != iRC)
            {
                return "";
            }
            StringBuilder sBrcode = sFolderName.Append("\\").Append(sFolderDescription);

            odmaClient.odmaDocumentSetInfo(newDocPath.ToString(), (Int32)odmaClient.DocumentInfo.DOCUMENT_NAME, name);
            odmaClient.odmaDocumentSetInfo(newDocPath.ToString(), (Int32)odmaClient.DocumentInfo.DOCUMENT_FILEPATH, sBrcode.ToString());
            // With leaveCheckedOut, the create-checked-out setting is applied before SaveAs so the
            // document stays checked out.
            if (true == leaveCheckedOut)
            {
                odmaClient.odmaDocumentSetInfo(newDocPath.ToString(), (Int32)odmaClient.DocumentInfo.DOCUMENT_MONIKER, "ODM_PW_CREATE_CHECKEDOUT=ON");
            }

            StringBuilder sheetPathODMA = new StringBuilder(255);
            odmaClient.odmaDocumentSaveAs(newDocPath.ToString(), sheetPathODMA, true, odmaClient.DocumentSaveAsType.UseExistingDocumentAllowOverwrite);
            return sheetPathODMA.ToString();
        }

        /// <summary>
        /// Imports a local sheet set file and its sheets into the DMS and returns the ODMAIDs
        /// collected by ImportSheetProcessor. With useExisting, a document of the same name in the
        /// mapped folder is locked and reused; otherwise a new checked-out document is created. Any
        /// exception yields an empty list.
        /// </summary>
        public List<string> ImportSheetSet(string sheetSetWorkdirPath, bool leaveSheetsCheckedOut, bool useExisting)
        {
            try
            {
                string sheetSetODMA_Path = "";
                if (useExisting == true)
                {
                    int iDirectoryId = SheetSetProcessor.GetDirectoryIdFromPath(sheetSetWorkdirPath);
                    if (iDirectoryId != 0)
                    {
                        StringBuilder sheetPathODMA = new StringBuilder(255);
                        odmaClient.odmaFindDocumentInFolder(iDirectoryId, Path.GetFileName(sheetSetWorkdirPath), sheetPathODMA);
                        if ((uint)odmaClient.ErrorCodes.ODMACL_OK == odmaClient.odmaDocumentLock(sheetPathODMA.ToString(), 0))
                        {
                            sheetSetODMA_Path = sheetPathODMA.ToString();
                        }
                    }
                }
                // True when the database was already open in the sheet set manager; only then is
                // it registered as managed below, while a database opened here leads to the DMS
                // document being closed instead.
                bool bOpenInministry = true;
                AcSmDatabase db = m_SSM.FindOpenDatabase(sheetSetWorkdirPath);
                if (null == db)
                {
                    db = m_SSM.OpenDatabase(sheetSetWorkdirPath, false);
                    bOpenInministry = false;
                }

                if (useExisting == false)
                {
                    sheetSetODMA_Path = ImportDocument(sheetSetWorkdirPath, Path.GetFileNameWithoutExtension(sheetSetWorkdirPath), true);
                }
                // Stops with an empty list when no DMS document could be found, locked or created.
                if (string.IsNullOrEmpty(sheetSetODMA_Path))
                {
                    return new List<string>();
                }

                AddWorkingDirAsResourcesLocation(db);

                // Seeded with a request string; the text returned by the client is stored as the
                // sheet set's ODMAID, as in CreateDatabase.
                StringBuilder synch = new StringBuilder(255);
                synch.Append("DOC_FOLDER_ODMAID");
                odmaClient.odmaDocumentGetInfo(sheetSetODMA_Path, (Int32)odmaClient.DocumentInfo.DOCUMENT_MONIKER, synch, 255);
                try
                {
                    db.LockDb(db);
                    SetProperty(db.GetSheetSet(), DmsPropertyFlags, "ODMAID", synch.ToString());
                }
                finally
                {
                    db.UnlockDb(db, true);
                }

                ImportSheetProcessor processor = new ImportSheetProcessor(this, sheetSetODMA_Path);
                SheetSetIterator iter = new SheetSetIterator(db, null, processor, null);

                if (bOpenInministry == true)
                {
                    StringBuilder path = new StringBuilder(255);
                    odmaClient.DocumentOpenMode type = odmaClient.DocumentOpenMode.DOCUMENTOPEN_ReadOrWrite;
                    // Opens the imported document read/write and registers the database the same
                    // way OpenDatabase does, then corrects paths and refreshes title blocks.
                    if ((uint)(odmaClient.ErrorCodes.ODMACL_OK) == odmaClient.documentOpen(sheetSetODMA_Path, path, 255, 16,
                        ref type, odmaClient.DocumentType.DOCUMENTTYPE_Default))
                    {
                        SheetSetDBDescriptor newDescr = new SheetSetDBDescriptor(db, false, db.GetFileName().ToLower());
                        IntPtr id = GetNextSheetSetID();
                        odmaClient.currentDocumentSetID(id, path.ToString());
                        newDescr.dbDocumentID = id;
                        StringBuilder sb = new StringBuilder(255);
                        sb.Append("ODM_PW_MONIKER");
                        odmaClient.documentGetInfo(newDescr.dbDocumentID, (Int32)odmaClient.DocumentInfo.DOCUMENT_MONIKER, sb, 255);
                        newDescr.PWMoniker = sb.ToString();

                        RegisterDatabase(newDescr);
                        CorrectDocumentPaths(db);
                        updateTBsInDatabase(db, TBUpdateType.UpdateDrawing);
                    }
                } 
                else
                {
                    odmaClient.odmaDocumentClose(sheetSetODMA_Path, true);
                }

                return processor.ImportedOdmaids;
            }
            catch
            {
                return new List<string>();
            }
        }
    }
}
