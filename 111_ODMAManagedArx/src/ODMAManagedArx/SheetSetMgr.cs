/*
 * Keeps a single process-wide manager that links sheet set databases opened in the sheet set COM
 * manager to documents in a document management system, which it reaches through odmaClient native
 * calls. An open or create is first posted by file name. When the event handler later reports the
 * matching database, a SheetSetDBDescriptor is built, stored in m_ManagedDatabases under the
 * database's object handle, and hooked for events. Sheet add, delete and change events then mirror
 * the sheet tree into DMS references. Each reference is numbered by a per-database SheetID counter
 * kept in a custom property. Public lookups address sheets and subsets by newline-separated tree
 * paths whose second item is the sheet set name.
 */
using Interop.ACSMCOMPONENTS24_1Lib;
using System;
using System.Collections;
using System.Runtime.InteropServices;
using System.Text;

using Autodesk.AutoCAD.DatabaseServices;
using model = ProjectWise.Integrations.Common;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace ODMAManagedArx
{
    /// <summary>
    /// The Instance getter creates and caches the manager. The constructor throws once that cache
    /// is set, and Dispose clears it so a later Instance call can build a new one.
    /// </summary>
    public class SheetSetMgr : IDisposable
	{
        /// <summary>
        /// P/Invoke into dmawin.dll. Its one function decides, in AddSheet, whether a subset folder
        /// is named by its description-revision or by its name.
        /// </summary>
        internal static class NativeMethods
        {
            [DllImport("dmawin.dll", CharSet = CharSet.Unicode)]
            public static extern bool aaApi_GetDescriptionUsage();
        }
        /// <summary>
        /// COM sheet set manager. It stays null if both creation attempts in the constructor fail,
        /// and then no event registration is made.
        /// </summary>
        private IAcSmSheetSetMgr m_SSM;
		/// <summary>
		/// One handler object receives manager, database and sheet set events. RegisterDatabase and
		/// ReRegisterHooks register it with each database and its sheet set.
		/// </summary>
		private SSMEventHandler managerEventHandler;
        /// <summary>
        /// Maps a database object handle string to its SheetSetDBDescriptor. Membership in this
        /// table is what every other method checks to treat a database as managed.
        /// </summary>
        internal Hashtable m_ManagedDatabases = new Hashtable();
        /// <summary>
        /// Cookie returned when the handler is registered on the manager; Dispose passes it back to
        /// Unregister.
        /// </summary>
        private int m_cookie = 0;
        /// <summary>
        /// Counter for document IDs handed to the native layer. It is pre-incremented, so the first
        /// ID issued is 256.
        /// </summary>
        private ulong m_iLastID = 255;
        private static SheetSetMgr m_Instance = null;
        /// <summary>
        /// Pending import pair written by AddFileNameToODMAidPair and read by
        /// getODMAIDfromDefferedToAttach. The path half is stored lower-case.
        /// </summary>
        private string m_sImportLayoutODMAID = null;
        private string m_sImportLayoutPath = null;
        /// <summary>
        /// File name expected by the next OpenDatabase event, together with its read-only flag.
        /// </summary>
        private string m_DSTPostedToOpen = null;
        private bool m_DSTPostedToOpenReadOnly = false;
        /// <summary>
        /// File name and document ID expected by the next CreateDatabase event.
        /// </summary>
        private string m_DSTPostedToCreate = null;
        /// <summary>
        /// Set by CreateDatabase and consumed once in DatabaseChanged, which clears it and then
        /// runs CorrectDocumentPaths for that database.
        /// </summary>
        internal string sDbNeedsToUpdatePathsID = "";
        /// <summary>
        /// One-shot flag read and cleared by the next AddSheet call. When it is set, the newly
        /// added sheet is opened.
        /// </summary>
        private bool m_bOpenSheetRequired = false;
        /// <summary>
        /// While this equals a descriptor's document ID, DatabaseChanged skips saving and
        /// AddSheet/DeleteSheet log warnings. CreateDatabase resets it to zero at its end.
        /// </summary>
        private IntPtr m_DSTPostedToCreateID = IntPtr.Zero;
        /// <summary>
        /// When true, OpenDatabase schedules an unlock on the new descriptor. CreateDatabase
        /// schedules one regardless of this flag.
        /// </summary>
        public static bool EnableOnDemandCheckout = false;
		public static int UnlockTime = 10;
        public static int CheckUpdateTime = 30;
        /// <summary>
        /// Time of the last save that failed with ODMACL_SelectFailed in DatabaseChanged. Saves
        /// from change events are skipped for one second after it.
        /// </summary>
        DateTime ErrorTime = DateTime.MinValue;
        private const string sDWGExt = ".dwg";
        internal IAcSmSubset LastCreatedSheetset;
        /// <summary>
        /// Prefixes that getActualizedOdmaId and getActualizedMoniker use to recognise ODMA IDs and
        /// monikers. Input without the prefix makes those methods return null.
        /// </summary>
        private const string prefixOdmaId = "::ODMA\\PWise\\";
        private const string prefixMoniker = "pw:\\\\";
        private const PropertyFlags DmsPropertyFlags = PropertyFlags.kPropertyViewable;
        #region public methods
        /// <summary>
        /// Builds the manager on first access and returns the same object on every later access
        /// until Dispose clears the cache.
        /// </summary>
        public static  SheetSetMgr Instance 
        {
            get
            {
                if (null == m_Instance)
                    m_Instance = new SheetSetMgr();
                return m_Instance;
            }
        }

        /// <summary>
        /// Tries direct COM creation first, then creation by CLSID through Activator. Each failure
        /// is only logged, so construction continues with m_SSM possibly null.
        /// </summary>
        public SheetSetMgr()
        {
            if (null != m_Instance)
                throw new Exception("The SheetSetMgr can be created only once");
            try
            {
                m_SSM = new AcSmSheetSetMgr() as IAcSmSheetSetMgr;
            }
            catch
            {
                odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_ERROR, "Cannot create the instance of AcSmSheetSetMgrClass");
                try
                {
                    m_SSM = Activator.CreateInstance(Marshal.GetTypeFromCLSID(typeof(AcSmSheetSetMgrClass).GUID)) as IAcSmSheetSetMgr;
                }
                catch
                {
                    odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_ERROR, "Cannot create the instance of AcSmSheetSetMgrClass by type");
                }
            }
            managerEventHandler = new SSMEventHandler(this);
            // Manager-level events are registered only when one of the creation attempts produced
            // an object.
            if (null != m_SSM)
                m_cookie = m_SSM.Register(managerEventHandler);
		}

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Only the disposing path does work. It unregisters the manager hook, then unhooks each
        /// managed database and clears the read-only attribute on read-only opens, and only then
        /// closes everything. The descriptors are left in m_ManagedDatabases.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                m_SSM.Unregister(m_cookie);

                // The keys are copied into a string array, and the loop walks that copy rather
                // than the hashtable itself.
                string[] allDatabases = (new ArrayList(m_ManagedDatabases.Keys)).ToArray(typeof(string)) as string[];
                foreach (string dbid in allDatabases)
                {
                    SheetSetDBDescriptor descr = m_ManagedDatabases[dbid] as SheetSetDBDescriptor;
                    UnRegisterDatabase(descr);
                    // For descriptors opened read-only, the ReadOnly attribute is removed from the
                    // database file on disk.
                    if (descr.ReadOnly)
                        System.IO.File.SetAttributes(descr.Database.GetFileName(), System.IO.File.GetAttributes(descr.Database.GetFileName()) & ~System.IO.FileAttributes.ReadOnly);    
                }
                // CloseAll runs after every managed database has had its hooks removed.
                m_SSM.CloseAll();
                m_TbUpdater = null;
                managerEventHandler = null;
                // Clearing the cached instance lets the Instance getter construct a fresh manager
                // later.
                m_Instance = null;
            }
        }
        #endregion

        #region Database events routines
        /// <summary>
        /// Adds a descriptor only once per ID, so hooks are never registered twice for the same
        /// database. Both cookies are stored on the descriptor for UnRegisterDatabase and
        /// ReRegisterHooks, and the descriptor is then passed to sessionFileManager.addDocument.
        /// </summary>
        private void RegisterDatabase(SheetSetDBDescriptor dbdescr)
        {
            if (!m_ManagedDatabases.Contains(dbdescr.ID))
            {
                m_ManagedDatabases.Add(dbdescr.ID, dbdescr);
                dbdescr.dbCookies = dbdescr.Database.Register(managerEventHandler);
                dbdescr.sheetCookies = dbdescr.Database.GetSheetSet().Register(managerEventHandler);
                sessionFileManager.addDocument(dbdescr);
            }
        }

        /// <summary>
        /// Leaves the entry in m_ManagedDatabases; CloseDatabase and CloseAllDatabases remove it
        /// themselves. Any exception is logged, and the steps after the failing one in the try
        /// block are skipped.
        /// </summary>
        private void UnRegisterDatabase(SheetSetDBDescriptor dbdescr)
        {
            if (m_ManagedDatabases.Contains(dbdescr.ID))
            {
                try
                {
                    // This runs while the descriptor is still in the table, because
                    // SetReadOnlyForInaccessibleSheets acts only on managed databases.
                    SetReadOnlyForInaccessibleSheets(dbdescr.Database, false);
                    dbdescr.Database.Unregister(dbdescr.dbCookies);
                    dbdescr.Database.GetSheetSet().Unregister(dbdescr.sheetCookies);
                    dbdescr.StopCheckInThread();
                }
                catch (Exception e)
                {
                    odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_ERROR, "UnRegisterDatabase exception:" + e.Message);
                }
            }
        }

        /// <summary>
        /// Replaces only the sheet set hook and its cookie. The database-level hook registered in
        /// RegisterDatabase stays as it was.
        /// </summary>
        private void ReRegisterHooks(SheetSetDBDescriptor descr)
        {
            descr.Database.GetSheetSet().Unregister(descr.sheetCookies);
            descr.sheetCookies = descr.Database.GetSheetSet().Register(managerEventHandler);
        }

        /// <summary>
        /// Looks the database up by handle; databases that are not managed are ignored.
        /// </summary>
        internal void ReRegisterHooks(AcSmDatabase db)
        {
            string id = db.GetObjectId().GetHandle();
            if (m_ManagedDatabases.Contains(id))
            {
                SheetSetDBDescriptor descr = m_ManagedDatabases[id] as SheetSetDBDescriptor;
                ReRegisterHooks(descr);
            }
        }

        /// <summary>
        /// Runs for every opened database but acts only when the file name matches the posted one,
        /// ignoring case. The posted name is not cleared here, so a later open of the same file
        /// matches again.
        /// </summary>
        internal void OpenDatabase(AcSmDatabase db)
        {
            if (null == m_DSTPostedToOpen)
                return;
            if (db.GetFileName().ToLower() == m_DSTPostedToOpen.ToLower())
            {
                SheetSetDBDescriptor newDescr = new SheetSetDBDescriptor(db, m_DSTPostedToOpenReadOnly, db.GetFileName().ToLower());
                // A fresh ID is issued and bound to the posted path in the native layer before any
                // documentGetInfo call uses it.
                IntPtr id = GetNextSheetSetID();
                odmaClient.NativeMethods.currentDocumentSetID(id, this.m_DSTPostedToOpen);
                newDescr.dbDocumentID = id;
                newDescr.ReadOnly = this.m_DSTPostedToOpenReadOnly;
                // The attribute name is written into the 255-character buffer before the call.
                // After the call, whatever the buffer holds becomes PWMoniker.
                StringBuilder sAttrValue = new StringBuilder(255);
                sAttrValue.Append("ODM_PW_MONIKER");
                odmaClient.NativeMethods.documentGetInfo(newDescr.dbDocumentID, (int)odmaClient.ODMFUNCTIONODMGETINFO.ODM_PW_MONIKER, sAttrValue, 255);
                newDescr.PWMoniker = sAttrValue.ToString();
                // Registration must come before CorrectDocumentPaths and updateTBsInDatabase:
                // SetReadOnlyForInaccessibleSheets and GetSheetODMAID return early for databases
                // not in m_ManagedDatabases.
                RegisterDatabase(newDescr);
                AddWorkingDirAsResourcesLocation(db);
                CorrectDocumentPaths(db);
                SheetSetProcessor.FetchRootObjects(db);
                updateTBsInDatabase(db, TBUpdateType.UpdateDrawing);
                odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "DST database opened:" + newDescr.PWMoniker);
                // Unlock scheduling on open depends on the static EnableOnDemandCheckout setting.
                if(EnableOnDemandCheckout)
                    newDescr.ScheduleUnlock(false);
            }
        }

        /// <summary>
        /// Counterpart of OpenDatabase for a file posted by SheetSetPostedToCreate. The document ID
        /// comes from the poster instead of GetNextSheetSetID, and the read-only flag is always
        /// false.
        /// </summary>
        internal void CreateDatabase(AcSmDatabase db)
        {
            if (null == m_DSTPostedToCreate)
                return;
            if (db.GetFileName().ToLower() == m_DSTPostedToCreate.ToLower())
            {
                SheetSetDBDescriptor newDescr = new SheetSetDBDescriptor(db, false, db.GetFileName().ToLower());
                newDescr.dbDocumentID = m_DSTPostedToCreateID;
                StringBuilder sAttrValue = new StringBuilder(255);
                sAttrValue.Append("ODM_PW_MONIKER");
                odmaClient.NativeMethods.documentGetInfo(newDescr.dbDocumentID, (int)odmaClient.ODMFUNCTIONODMGETINFO.ODM_PW_MONIKER, sAttrValue, 255);
                newDescr.PWMoniker = sAttrValue.ToString();
                RegisterDatabase(newDescr);
                AddWorkingDirAsResourcesLocation(db);
                // Marks this database so the next DatabaseChanged event for it corrects document
                // paths once.
                sDbNeedsToUpdatePathsID=newDescr.ID;
                // This save happens while m_DSTPostedToCreateID still equals the descriptor's ID,
                // so change events raised meanwhile do not trigger their own save.
                odmaClient.NativeMethods.documentSave(newDescr.dbDocumentID, 0, 1, 1);
                // Same buffer convention as the moniker lookup, but pre-filled with
                // DOC_FOLDER_ODMAID. The text read back is stored as the sheet set's ODMAID
                // property.
                StringBuilder sDocumentFolderODMAID = new StringBuilder(255);
                sDocumentFolderODMAID.Append("DOC_FOLDER_ODMAID");
                odmaClient.NativeMethods.documentGetInfo(newDescr.dbDocumentID, (int)odmaClient.ODMFUNCTIONODMGETINFO.ODM_PW_MONIKER, sDocumentFolderODMAID, 255);
                try
                {
                    // The property write is wrapped in LockDb/UnlockDb, and UnlockDb sits in
                    // finally so it runs even if SetProperty throws.
                    db.LockDb(db);
                    SetProperty(db.GetSheetSet(), DmsPropertyFlags, "ODMAID", sDocumentFolderODMAID.ToString());
                }
                finally
                {
                    db.UnlockDb(db, true);
                }
                // Resetting the create ID ends the window in which DatabaseChanged skips saves and
                // AddSheet/DeleteSheet log warnings.
                m_DSTPostedToCreateID = IntPtr.Zero;
                odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "DST database created:" + newDescr.PWMoniker);
                newDescr.ScheduleUnlock(false);
            }
        }

        /// <summary>
        /// Order matters. Hooks are removed and the read-only attribute cleared before the COM
        /// close; the table entry is removed before the DMS document is closed or, with bDelete,
        /// deleted. Unmanaged databases are ignored.
        /// </summary>
        internal void CloseDatabase(AcSmDatabase db, bool bDelete)
        {
            string sNameToRemove = db.GetObjectId().GetHandle();
            if (m_ManagedDatabases.Contains(sNameToRemove))
            {
                SheetSetDBDescriptor descr = m_ManagedDatabases[sNameToRemove] as SheetSetDBDescriptor;
                UnRegisterDatabase(descr);
                if (descr.ReadOnly)
                    System.IO.File.SetAttributes(db.GetFileName(), System.IO.File.GetAttributes(db.GetFileName()) & ~System.IO.FileAttributes.ReadOnly); 
                m_SSM.Close(db);
                // The descriptor's Database is set to null after the COM close and before
                // CloseUsedDocuments.
                descr.Database = null;
                descr.CloseUsedDocuments();
                m_ManagedDatabases.Remove(sNameToRemove);

                if (bDelete)
                    odmaClient.NativeMethods.documentDelete(descr.dbDocumentID);
                else
                    odmaClient.NativeMethods.documentClose(descr.dbDocumentID);
                // Command availability is refreshed after the managed set shrinks.
                DmsOnOffCommandHandler.RaiseCanExecuteChanged();
                odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "DST database closed:" + descr.PWMoniker);
            }
        }

        /// <summary>
        /// Unlike CloseDatabase, the DMS document and the used documents are closed only when
        /// closeDmsDocument is true. The table is cleared in one step after the loop instead of
        /// entry by entry.
        /// </summary>
        public void CloseAllDatabases(bool closeDmsDocument)
        {
            foreach (SheetSetDBDescriptor descr in m_ManagedDatabases.Values)
            {
                UnRegisterDatabase(descr);
                if (descr.ReadOnly)
                    System.IO.File.SetAttributes(descr.Database.GetFileName(), System.IO.File.GetAttributes(descr.Database.GetFileName()) & ~System.IO.FileAttributes.ReadOnly); 
                m_SSM.Close(descr.Database);
                if (closeDmsDocument)
                {
                    odmaClient.NativeMethods.documentClose(descr.dbDocumentID);
                    descr.CloseUsedDocuments();
                }
            }
            m_ManagedDatabases.Clear();
            DmsOnOffCommandHandler.RaiseCanExecuteChanged();
        }

        /// <summary>
        /// Handles a change on a managed database. It skips everything while the database is being
        /// created. Otherwise it may save, then re-registers the sheet set hook, and runs a
        /// one-time path correction if CreateDatabase asked for it.
        /// </summary>
        internal void DatabaseChanged(AcSmDatabase db)
        {
            string id = db.GetObjectId().GetHandle();
            if (m_ManagedDatabases.Contains(id))
            {
                SheetSetDBDescriptor descr = m_ManagedDatabases[id] as SheetSetDBDescriptor;
                if (m_DSTPostedToCreateID == descr.dbDocumentID)
                    return;
                // Saves are throttled. After a failed save at time T, change events within the
                // following second do not save.
                if ((DateTime.UtcNow - ErrorTime).TotalSeconds > 1)
                {
                    // The monitor on the descriptor is the same one UpdateServerCopyThread takes,
                    // so the two saves cannot run at once. A save is tried only when
                    // descr.IsLocked is true.
                    lock (descr)
                    {
                        if (descr.IsLocked)
                        {
                            // DoNotLockDocumentOnWriteAccess is forced true for this save and then
                            // restored, so the value held before the event is kept.
                            bool oldValue = descr.DoNotLockDocumentOnWriteAccess;
                            descr.DoNotLockDocumentOnWriteAccess = true;
                            if (odmaClient.ErrorCodes.ODMACL_SelectFailed == odmaClient.NativeMethods.documentSave(descr.dbDocumentID, 0, 0, 0))
                                ErrorTime = DateTime.UtcNow; // avoid to many save, on save failed
                            descr.DoNotLockDocumentOnWriteAccess = oldValue;
                        }
                    }
                }
                // The sheet set hook is re-registered on every change event of a managed database.
                ReRegisterHooks(descr);
                if (sDbNeedsToUpdatePathsID == descr.ID)
                {
                    sDbNeedsToUpdatePathsID = "";
                    CorrectDocumentPaths(db);
                }
            }
        }

        /// <summary>
        /// Depth-first search, consuming the enumerator, for a sheet whose layout file matches
        /// sFileName ignoring case and that already has a non-empty ODMAID from GetSheetODMAID.
        /// Returns null when nothing is found.
        /// </summary>
        private string getODMAIDforReferencedFile(IAcSmEnumComponent sheets, string sFileName)
        {
            IAcSmComponent compnt;
            while ((compnt = sheets.Next()) != null)
            {
                if (compnt is IAcSmSheet)
                {
                    IAcSmSheet sheet = (IAcSmSheet)compnt;
                    if (sheet.GetLayout().GetFileName().ToLower() == sFileName.ToLower())
                    {
                        string sODMAID = GetSheetODMAID(sheet);
                        if (sODMAID != "")
                            return sODMAID;
                    }
                }
                else if (compnt is IAcSmSubset)
                {
                    IAcSmSubset subset = (IAcSmSubset)compnt;
                    string sODMAID = getODMAIDforReferencedFile(subset.GetSheetEnumerator(), sFileName);
                    if (sODMAID != null)
                        return sODMAID;
                }
            }
            return null;
        }

        /// <summary>
        /// Sets the one-shot flag that the next AddSheet reads and clears.
        /// </summary>
        public void IsNeedToOpenNewSheet(bool bOpenRequired)
        {
            m_bOpenSheetRequired = bOpenRequired;
        }

        /// <summary>
        /// Returns an empty string when the sheet, its database, the managed entry or the SheetID
        /// property is missing, or when the native lookup fails. SheetID is read with ulong.Parse,
        /// so a non-numeric value throws.
        /// </summary>
        internal string GetSheetODMAID(IAcSmSheet sheet)
        {
            if (null == sheet)
                return "";
            AcSmDatabase db = sheet.GetDatabase();
            if (null == db)
                return "";
            string id = db.GetObjectId().GetHandle();
            if (!m_ManagedDatabases.Contains(id))
                return "";
            AcSmCustomPropertyValue sheetRefID = sheet.GetCustomPropertyBag().GetProperty("SheetID");
            if (null == sheetRefID || null == sheetRefID.GetValue())
                return "";
            ulong iSheetRefID = ulong.Parse(sheetRefID.GetValue() as string);
            SheetSetDBDescriptor descr = m_ManagedDatabases[id] as SheetSetDBDescriptor;
            StringBuilder sODMAID = new StringBuilder(255);
            // The native lookup takes both the numeric reference ID and the sheet's layout file
            // name.
            if ((uint)odmaClient.ErrorCodes.ODMACL_Success == odmaClient.NativeMethods.documentReferenceGetODMAID(descr.dbDocumentID, iSheetRefID, sheet.GetLayout().GetFileName(), sODMAID, sODMAID.Capacity))
                return sODMAID.ToString();
            else
                return "";
        }

        /// <summary>
        /// An exact match of the lower-cased file name against the stored path returns the stored
        /// ID. If the stored ID is the text MULTIPLE_ODMA_ID, any file whose lower-case name
        /// appears inside the stored path also matches. Example: stored path c:\w\a.dwg with that
        /// ID and input d:\x\A.DWG is not an exact match, but a.dwg is contained, so
        /// MULTIPLE_ODMA_ID is returned. The pair stays stored after use.
        /// </summary>
        private string getODMAIDfromDefferedToAttach(string sFileName)
        {
            if (null != m_sImportLayoutPath)
            {
                if (sFileName.ToLower() == m_sImportLayoutPath || (m_sImportLayoutPath.Contains(System.IO.Path.GetFileName(sFileName).ToLower()) 
                    && m_sImportLayoutODMAID == "MULTIPLE_ODMA_ID"))
                {
                    return m_sImportLayoutODMAID;
                }
            }
            return null;
        }

        internal void AddSheet(AcSmDatabase db, IAcSmSheet sheet)
        {
            // The flag is consumed before the null and DMS-enabled checks, so it is cleared even
            // when the method returns early.
            bool openSheet = m_bOpenSheetRequired;
            m_bOpenSheetRequired = false;//prevent that any sheet that been processed after will be opened
            if (null == db || null == sheet || !odmaClient.NativeMethods.GetDmsEnabled())
                return;
            string id = db.GetObjectId().GetHandle();
            if (m_ManagedDatabases.Contains(id))
            {
                SheetSetDBDescriptor descr = m_ManagedDatabases[id] as SheetSetDBDescriptor;
                string sODMAIDForAttach = null;
                string sLayoutName = sheet.GetLayout().GetFileName();
                if (m_DSTPostedToCreateID == descr.dbDocumentID)
                {
                    // this is a sheet that been added on open
                    // should not happen, but added by safety
                    odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_WARNING, "New sheet:" + sLayoutName + " is added while shee set creation");
                }
                // The pending import pair is tried first. Failing that, another sheet in this set
                // with the same layout file that already has an ODMAID is used.
                sODMAIDForAttach = getODMAIDfromDefferedToAttach(sLayoutName);
                if (null == sODMAIDForAttach)
                    sODMAIDForAttach = getODMAIDforReferencedFile(descr.Database.GetSheetSet().GetSheetEnumerator(), sheet.GetLayout().GetFileName());
                // The ID is allocated before the branch is chosen, so the final else-return path
                // still advances LastSheetID.
                ulong newId = GetNewSheetID(db);

                IAcSmSubset subset = (IAcSmSubset)sheet.GetOwner();
                string sSheetSetPath = subset.GetNewSheetLocation().GetFileName();

                // A new DMS document is created only when no ODMAID was found and the layout sits
                // directly in the subset's new-sheet folder, compared ignoring case. A file
                // elsewhere with no ID falls through to the final return.
                if (null == sODMAIDForAttach && sSheetSetPath.ToLower() == System.IO.Path.GetDirectoryName(sLayoutName).ToLower())
                {// try to create local sheet on DST location
                    //need to create new dms entry
                    odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_TRACE, "SheetSetMgr.AddSheet,create new sheet on dms");
                    StringBuilder sNewDmsDocPath = new StringBuilder(255);
                    if (odmaClient.ErrorCodes.ODMACL_Success == odmaClient.NativeMethods.NewDocument(sNewDmsDocPath, 0x10, null, sheet.GetLayout().GetFileName()))
                    {
                        StringBuilder sSubFolderPath = new StringBuilder(255);
                        // If the subset carries an ODMAID, the target folder path is that folder's
                        // moniker, a backslash, and either its description-revision or its name.
                        // Otherwise the sheet set document's own moniker is used.
                        AcSmCustomPropertyValue si = subset.GetCustomPropertyBag().GetProperty("ODMAID");
                        if (null != si && null != si.GetValue())
                        {
                            System.Text.StringBuilder sOdmaPath = new System.Text.StringBuilder(255);
                            odmaClient.NativeMethods.odmaFolderGetInfo(si.GetValue().ToString(), 0x12/*ODM_PW_MONIKER*/, sOdmaPath, 255);
                            System.Text.StringBuilder sFID = new System.Text.StringBuilder(255);
                            if (SheetSetMgr.NativeMethods.aaApi_GetDescriptionUsage())
                            {
                                odmaClient.NativeMethods.odmaFolderGetInfo(si.GetValue().ToString(), (int)odmaClient.ODMFUNCTIONODMGETINFO.ODM_PW_DESCRIPTION_REVISION, sFID, 255);
                            }
                            else
                            {
                                odmaClient.NativeMethods.odmaFolderGetInfo(si.GetValue().ToString(), (int)odmaClient.ODMFUNCTIONODMGETINFO.ODM_PW_NAME, sFID, 255);
                            }
                            // Append returns the same builder, so sSubFolderPath and sOdmaPath now
                            // refer to one buffer.
                            sSubFolderPath = sOdmaPath.Append("\\").Append(sFID);
                        }
                        else
                        {
                            odmaClient.NativeMethods.documentGetInfo(descr.dbDocumentID, 0x12/*ODM_PW_MONIKER*/, sSubFolderPath, 255);
                        }
                        
                        // Name, folder path and a create-checked-out switch are set on the new
                        // document before SaveAs. The switch travels as a key=value string through
                        // the moniker attribute code.
                        odmaClient.NativeMethods.odmaDocumentSetInfo(sNewDmsDocPath.ToString(), (int)odmaClient.ODMFUNCTIONODMGETINFO.ODM_PW_NAME, sheet.GetLayout().GetName());
                        odmaClient.NativeMethods.odmaDocumentSetInfo(sNewDmsDocPath.ToString(), 0x12/*ODM_PW_MONIKER*/, sSubFolderPath.ToString());
                        odmaClient.NativeMethods.odmaDocumentSetInfo(sNewDmsDocPath.ToString(), (int)odmaClient.ODMFUNCTIONODMGETINFO.ODM_PW_MONIKER, "ODM_PW_CREATE_CHECKEDOUT=ON");
                        StringBuilder odma_sSavedFile = new StringBuilder(255);
                        odmaClient.NativeMethods.odmaDocumentSaveAs(sNewDmsDocPath.ToString(), odma_sSavedFile, true, odmaClient.DocumentSaveAsType.UseExistingDocumentAllowOverwrite);
                        // The saved document's ID is attached to the sheet set document as a sheet
                        // reference under newId.
                        odmaClient.NativeMethods.documentReferenceAttach(descr.dbDocumentID, 
                            odma_sSavedFile.ToString(), newId, odmaClient.OdmaReferenceType.REFERENCETYPE_Sheet, 0, 0);
                        StringBuilder sAttrValue = new StringBuilder(255);
                        sAttrValue.Append("ODM_PW_MONIKER");
                        odmaClient.NativeMethods.odmaDocumentGetInfo(odma_sSavedFile.ToString(), (int)odmaClient.ODMFUNCTIONODMGETINFO.ODM_PW_MONIKER, sAttrValue, 255);
                        // The stored SheetID is what GetSheetODMAID, DeleteSheet,
                        // setNewLayoutForSheet and openSheetReferenceAsNewDocument later parse to
                        // find this reference.
                        SetProperty(sheet, DmsPropertyFlags, "Dms Location", sAttrValue.ToString());
                        SetProperty(sheet, DmsPropertyFlags, "SheetID", newId.ToString());
                        // When no open was requested the new document is closed; otherwise it is
                        // opened through the reference just attached.
                        if (!openSheet)
                            odmaClient.NativeMethods.odmaDocumentClose(odma_sSavedFile.ToString(), true);
                        else
                            openSheetReferenceAsNewDocument(sheet, false);
                        // The sheet set document is saved after the new reference is attached.
                        odmaClient.NativeMethods.documentSave(descr.dbDocumentID,
                            0, 0, 1);
                        odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "New sheet:" + sLayoutName + " is added as " + odma_sSavedFile.ToString());
                        odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "Is referenced as " + newId.ToString() + "refelm");
                    }
                }
                else if (null != sODMAIDForAttach)
                {//attach reference for existing dms document
                    odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_TRACE, "SheetSetMgr.AddSheet,attach the reference to the referenced file");
                    // A concrete ODMAID is attached directly. For MULTIPLE_ODMA_ID, the attach
                    // goes through documentReferenceAttachSelected with only the file name, and
                    // the resulting ID is read back so the moniker lookup below uses a real ID.
                    if (sODMAIDForAttach != "MULTIPLE_ODMA_ID")
                        odmaClient.NativeMethods.documentReferenceAttach(descr.dbDocumentID, sODMAIDForAttach, newId, odmaClient.OdmaReferenceType.REFERENCETYPE_Sheet, 0, 0);
                    else
                    {
                        odmaClient.NativeMethods.documentReferenceAttachSelected(descr.dbDocumentID, newId, odmaClient.OdmaReferenceType.REFERENCETYPE_Sheet, System.IO.Path.GetFileName(sLayoutName), 0, 0);
                        StringBuilder odma_newRefID = new StringBuilder(255);
                        odmaClient.NativeMethods.documentReferenceGetODMAID(descr.dbDocumentID, newId, sLayoutName, odma_newRefID, 255);
                        sODMAIDForAttach = odma_newRefID.ToString();
                    }
                    StringBuilder sAttrValue = new StringBuilder(255);
                    sAttrValue.Append("ODM_PW_MONIKER");
                    odmaClient.NativeMethods.odmaDocumentGetInfo(sODMAIDForAttach, (int)odmaClient.ODMFUNCTIONODMGETINFO.ODM_PW_MONIKER, sAttrValue, 255);
                    SetProperty(sheet, DmsPropertyFlags, "Dms Location", sAttrValue.ToString());
                    SetProperty(sheet, DmsPropertyFlags, "SheetID", newId.ToString());
                    odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "Existing sheet:" + sLayoutName + "(" + sODMAIDForAttach + ")");
                    odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "Is referenced as " + newId.ToString() + "refelm");
                    if (openSheet)
                        openSheetReferenceAsNewDocument(sheet, false);
                }
                else
                    return; //nothing to do 

                // Both attaching branches end by opening the reference at the layout's file path.
                // The else branch above has already returned.
                StringBuilder sOpenedPath = new StringBuilder(255);
                odmaClient.NativeMethods.documentReferenceOpen(descr.dbDocumentID, sheet.GetLayout().GetFileName(), sOpenedPath, sOpenedPath.Capacity, newId, IntPtr.Zero, 0, odmaClient.OdmaReferenceType.REFERENCETYPE_Sheet, false, true, false, false);
            }
        }

        /// <summary>
        /// Detaches the reference named by the sheet's SheetID. Sheets without a SheetID, or in
        /// unmanaged databases, are left alone.
        /// </summary>
        internal void DeleteSheet(AcSmDatabase db, IAcSmSheet sheet)
        {
            odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_TRACE, "SheetSetMgr.DeleteSheet");
            if (null == db || null == sheet)
                return;
            string id = db.GetObjectId().GetHandle();
            if (m_ManagedDatabases.Contains(id))
            {
                SheetSetDBDescriptor descr = m_ManagedDatabases[id] as SheetSetDBDescriptor;
                AcSmCustomPropertyValue sheetRefID = sheet.GetCustomPropertyBag().GetProperty("SheetID");
                if (null != sheetRefID && null != sheetRefID.GetValue())
                {
                    ulong iSheetRefID = ulong.Parse(sheetRefID.GetValue() as string);
                    if (m_DSTPostedToCreateID == descr.dbDocumentID)
                    {
                        // this is a sheet that been added on open
                        // should not happen, but added by safety
                        odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_WARNING, "New sheet:" + iSheetRefID.ToString() + " is deleted while sheet set creation");
                    }
                    odmaClient.NativeMethods.documentReferenceDetach(descr.dbDocumentID, "", iSheetRefID);
                }
            }
        }

        /// <summary>
        /// Only the SheetSetIterator construction is done here, with view, sheet and subset
        /// processors, and the object is not kept. The read-only switch for inaccessible references
        /// is turned on afterwards.
        /// </summary>
        internal void CorrectDocumentPaths(AcSmDatabase db)
        {
            SheetSetIterator iter = new SheetSetIterator(db, new SheetViewProcessor(), new SheetPathChanger(this), new SubSetPathChanger(this));
            SetReadOnlyForInaccessibleSheets(db, true);
        }

        /// <summary>
        /// Uses the parent of the folder that holds the database file: c:\w\set\a.dst gives c:\w.
        /// It returns early if a resource with that name, ignoring case, already exists, so the
        /// entry is added at most once per call.
        /// </summary>
        private void AddWorkingDirAsResourcesLocation(AcSmDatabase db)
        {
            string sDWGParentLocation = System.IO.Directory.GetParent(System.IO.Path.GetDirectoryName(db.GetFileName())).ToString();
            IAcSmEnumFileReference iFRevRefEnum = db.GetSheetSet().GetResources().GetEnumerator();
            IAcSmFileReference aFRevRef;
            while (null != (aFRevRef = iFRevRefEnum.Next()))
            {
                if (aFRevRef.GetFileName().ToLower() == sDWGParentLocation.ToLower())
                    return;
            }
            //resource file was not added
            try
            {
                // The resource list is changed under the database lock, which is released in
                // finally.
                db.LockDb(db);
                aFRevRef = new AcSmFileReference();
                aFRevRef.InitNew(db);
                aFRevRef.SetFileName(sDWGParentLocation);
                db.GetSheetSet().GetResources().Add(aFRevRef);
            }
            finally
            {
                db.UnlockDb(db, true);
            }
        }

        /// <summary>
        /// Builds a new property value bound to the component's bag with the given flags. Any
        /// existing value under the key is replaced. CreateDatabase, ImportSheetSet and the subset
        /// setters call it between LockDb and UnlockDb.
        /// </summary>
        internal void SetProperty(IAcSmComponent pComp, PropertyFlags propertyFlag, string key, string val)
        {
            AcSmCustomPropertyValue sProp = new AcSmCustomPropertyValue();
            sProp.InitNew(pComp.GetCustomPropertyBag());
            sProp.SetFlags(propertyFlag);
            sProp.SetValue(val);
            pComp.GetCustomPropertyBag().SetProperty(key, sProp);
        }

        /// <summary>
        /// Reads LastSheetID from the sheet set bag, adds two, and stores it back. With no property
        /// yet, 0 becomes 2 and the next call returns 4, so the IDs handed out are even and never
        /// zero.
        /// </summary>
        internal ulong GetNewSheetID(AcSmDatabase db)
        {
            AcSmCustomPropertyValue val = db.GetSheetSet().GetCustomPropertyBag().GetProperty("LastSheetID");
            string sLastId;
            if (null == val)
                sLastId = "0";
            else
                sLastId = val.GetValue() as string;
            ulong lastID = ulong.Parse(sLastId);
            lastID++;//DMS treat ID 0 as error, so we need to add at lest one on-top
            lastID++;//increment global id's once
            SetProperty(db.GetSheetSet(), PropertyFlags.CUSTOM_SHEETSET_PROP, "LastSheetID", lastID.ToString());
            return lastID;
        }

        /// <summary>
        /// Linear scan of managed descriptors, comparing the sheet set name with exact case. When
        /// names repeat, the first match found wins.
        /// </summary>
        private AcSmDatabase getDatabaseByName(string sName)
        {
            foreach (SheetSetDBDescriptor descr in m_ManagedDatabases.Values)
            {
                if (descr.Database.GetSheetSet().GetName() == sName)
                    return descr.Database;
            }
            return null;
        }

        /// <summary>
        /// Strips line breaks, splits on ':' and returns the first trimmed segment ending in .dwg,
        /// ignoring case, or an empty string. Example: 'Sheet: A-101.dwg' gives 'A-101.dwg'.
        /// </summary>
        private string findFileNameInDescription(string sDescr)
        {
            sDescr = sDescr.Replace("\n", "").Replace("\r", "");
            string[] parts = sDescr.Split(':');
            for (int i = 0; i < parts.Length; i++)
            {
                if (parts[i].EndsWith(sDWGExt, StringComparison.InvariantCultureIgnoreCase))
                    return parts[i].Trim();
            }
            return "";
        }

        /// <summary>
        /// Returns 'number - title' when the number is non-empty, else the title. The tree-path
        /// finders compare path items against this exact text.
        /// </summary>
        private string getSheetDisplayName(IAcSmSheet sheet)
        {
            if (sheet.GetNumber() != "")
                return sheet.GetNumber() + " - " + sheet.GetTitle();
            return sheet.GetTitle();
        }

        /// <summary>
        /// A one-item path matches only sheets by display name. A longer path matches only subsets
        /// by name and recurses with the first item removed. Example: ['Arch', 'A1 - Plan'] enters
        /// subset Arch, then looks for a sheet shown as 'A1 - Plan'.
        /// </summary>
        private IAcSmSheet findSheetByPathinTreeRecursive(string[] itemTree, IAcSmEnumComponent sheets)
        {
            IAcSmComponent compnt;
            while (null != (compnt = sheets.Next()))
            {
                if (compnt is IAcSmSheet && itemTree.Count() == 1)
                {
                    IAcSmSheet sheet = (IAcSmSheet)compnt;
                    if (getSheetDisplayName(sheet) == itemTree.First())
                        return sheet;
                }
                else if (compnt is IAcSmSubset && itemTree.Count() != 1)
                {
                    IAcSmSubset subset = (IAcSmSubset)compnt;
                    if (subset.GetName() == itemTree.First())
                    {
                        IAcSmSheet found = findSheetByPathinTreeRecursive(itemTree.Skip(1).ToArray(), subset.GetSheetEnumerator());
                        if (null != found)
                            return found;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Path items are split on newline. Item 0 is not used, item 1 is the sheet set name, and
        /// the rest lead to the sheet. Fewer than two items gives null.
        /// </summary>
        private IAcSmSheet findSheetByPathinTree(string PathInTree)
        {
            string[] items = PathInTree.Split('\n');
            if (items.Count() < 2)
                return null;
            AcSmDatabase db = getDatabaseByName(items[1]);
            if (null == db)
                return null;
            return findSheetByPathinTreeRecursive(items.Skip(2).ToArray(), db.GetSheetSet().GetSheetEnumerator());
        }

        /// <summary>
        /// Walks levels from item 2. At each level it scans for a subset with that name and
        /// descends, or on the last level accepts a sheet's display name and returns that sheet's
        /// owner. When a level finds no match, or there are only two items, the sheet set root is
        /// returned instead of null.
        /// </summary>
        private IAcSmSubset findSheeSubSettByPathinTree(string PathInTree)
        {
            string[] items = PathInTree.Split('\n');
            AcSmDatabase db = getDatabaseByName(items[1]);
            if (null == db)
                return null;
            IAcSmEnumComponent components = db.GetSheetSet().GetSheetEnumerator();
            for (int level = 2; level < items.Length; level++)
            {
                IAcSmComponent compnt;
                while (null != (compnt = components.Next()))
                {
                    if (compnt is IAcSmSubset)
                    {
                        IAcSmSubset subset = (IAcSmSubset)compnt;
                        if (subset.GetName() != items[level])
                            continue;
                        if (level == items.Length - 1)
                            return subset;
                        components = subset.GetSheetEnumerator();
                        break;
                    }
                    if (compnt is IAcSmSheet)
                    {
                        IAcSmSheet sheet = (IAcSmSheet)compnt;
                        if (getSheetDisplayName(sheet) == items[level] && level == items.Length - 1)
                            return sheet.GetOwner() as IAcSmSubset;
                    }
                }
            }
            return db.GetSheetSet();
        }

        /// <summary>
        /// Depth-first search. A sheet matches on display name and, when sFileName is non-empty,
        /// also on layout file name ignoring case.
        /// </summary>
        private IAcSmSheet findSheetByName(IAcSmEnumComponent sheets, string sName, string sFileName)
        {
            IAcSmComponent compnt;
            while (null != (compnt = sheets.Next()))
            {
                if (compnt is IAcSmSheet)
                {
                    IAcSmSheet sheet = (IAcSmSheet)compnt;
                    if (getSheetDisplayName(sheet) == sName)
                    {
                        if ("" != sFileName)
                        {
                            if (sheet.GetLayout().GetFileName().ToLower() == sFileName.ToLower())
                                return sheet;
                        }
                        else
                            return sheet;
                    }
                }
                else if (compnt is IAcSmSubset)
                {
                    IAcSmSubset subset = (IAcSmSubset)compnt;
                    IAcSmSheet found = findSheetByName(subset.GetSheetEnumerator(), sName, sFileName);
                    if (null != found)
                        return found;
                }
            }
            return null;
        }

        /// <summary>
        /// A sheet matches when one of its views has the given name and the category fits. The
        /// category fits when names are equal, when the view has no category, or when sCategoryName
        /// is empty; the optional file filter then applies.
        /// </summary>
        private IAcSmSheet findSheetByViewAndCategory(IAcSmEnumComponent sheets, string sCategoryName, string sViewName, string sFileName)
        {
            IAcSmComponent compnt;
            while (null != (compnt = sheets.Next()))
            {
                if (compnt is IAcSmSheet)
                {
                    IAcSmSheet sheet = (IAcSmSheet)compnt;
                    IAcSmEnumSheetView views = sheet.GetSheetViews().GetEnumerator();
                    IAcSmSheetView view;
                    while (null != (view = views.Next()))
                    {
                        if (view.GetName() != sViewName)
                            continue;
                        bool bCategoryMatches = false;
                        if (null != view.GetCategory() && sCategoryName != "")
                        {
                            if (view.GetCategory().GetName() == sCategoryName)
                                bCategoryMatches = true;
                        }
                        else
                            bCategoryMatches = true;
                        if (bCategoryMatches)
                        {
                            if ("" != sFileName)
                            {
                                if (sheet.GetLayout().GetFileName().ToLower() == sFileName.ToLower())
                                    return sheet;
                            }
                            else
                                return sheet;
                        }
                    }
                }
                else if (compnt is IAcSmSubset)
                {
                    IAcSmSubset subset = (IAcSmSubset)compnt;
                    IAcSmSheet found = findSheetByViewAndCategory(subset.GetSheetEnumerator(), sCategoryName, sViewName, sFileName);
                    if (null != found)
                        return found;
                }
            }
            return null;
        }
        #endregion

        #region public interop methods
        /// <summary>
        /// Pre-increment, so consecutive calls return 256, 257 and so on. Each ID is unique for the
        /// manager's lifetime.
        /// </summary>
        public IntPtr GetNextSheetSetID()
        {
            return (IntPtr)(++m_iLastID);
        }

        /// <summary>
        /// Records the file that the next OpenDatabase event should claim; the comparison there
        /// ignores case.
        /// </summary>
        public void CurrentSheetSetPostedToOpen(string Filename, bool bReadOnly)
        {
            m_DSTPostedToOpen = Filename;
            m_DSTPostedToOpenReadOnly = bReadOnly;
        }

        /// <summary>
        /// Also records the document ID, which marks that document as under creation until
        /// CreateDatabase resets it.
        /// </summary>
        public void SheetSetPostedToCreate(IntPtr sheetID, string Filename)
        {
            m_DSTPostedToCreate = Filename;
            m_DSTPostedToCreateID = sheetID;
        }

        /// <summary>
        /// With a SheetID, opens through the DMS reference and returns true only on ODMACL_Success.
        /// Without one, opens the layout file locally through AcadUtils.OpenFromLocal. A null sheet
        /// or an unmanaged database returns false.
        /// </summary>
        private bool openSheetReferenceAsNewDocument(IAcSmSheet sheet, bool bReadOnly)
        {
            odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_TRACE, "SheetSetMgr.openSheetReferenceAsNewDocument");
            if (null == sheet)
                return false;
            string dbID = sheet.GetDatabase().GetObjectId().GetHandle();
            if (!m_ManagedDatabases.Contains(dbID))
                return false;
            SheetSetDBDescriptor descr = m_ManagedDatabases[dbID] as SheetSetDBDescriptor;
            AcSmCustomPropertyValue sheetRefID = sheet.GetCustomPropertyBag().GetProperty("SheetID");
            if (null != sheetRefID && null != sheetRefID.GetValue())
            {                
                ulong iSheetRefID = ulong.Parse(sheetRefID.GetValue().ToString());
                // bReadOnly is passed by ref; any value written back stays local to this method.
                return ((uint)odmaClient.ErrorCodes.ODMACL_Success == odmaClient.NativeMethods.OpenReferenceAsNewDocument(descr.dbDocumentID, iSheetRefID, sheet.GetLayout().GetFileName(), ref bReadOnly));
            }
            else
            {
                return ODMAManagedArx.Utils.AcadUtils.OpenFromLocal(sheet.GetLayout().GetFileName(), bReadOnly);
            }
        }

        public bool OpenSheetByPathInTree(string PathInTree, bool bReadOnly)
        {
            IAcSmSheet sheet = findSheetByPathinTree(PathInTree);
            return openSheetReferenceAsNewDocument(sheet, bReadOnly);
        }

        /// <summary>
        /// sDescr can carry a .dwg name that singles out one of several sheets with the same
        /// display name.
        /// </summary>
        public bool OpenSheetBySheetName(string sDatabaseName, string sSheetName, bool bReadOnly, string sDescr)
        {
            AcSmDatabase db = getDatabaseByName(sDatabaseName);
            if (null == db)
                return false;
            IAcSmSheet sheet = findSheetByName(db.GetSheetSet().GetSheetEnumerator(), sSheetName, findFileNameInDescription(sDescr));
            return openSheetReferenceAsNewDocument(sheet, bReadOnly);
        }

        /// <summary>
        /// The optional file filter is again taken from sDescr through findFileNameInDescription.
        /// </summary>
        public bool OpenSheetByCategoryAndView(string sDatabaseName, string sCategoryName, string sViewName, bool bReadOnly, string sDescr)
        {
            AcSmDatabase db = getDatabaseByName(sDatabaseName);
            if (null == db)
                return false;
            IAcSmSheet sheet = findSheetByViewAndCategory(db.GetSheetSet().GetSheetEnumerator(), sCategoryName, sViewName, findFileNameInDescription(sDescr));
            return openSheetReferenceAsNewDocument(sheet, bReadOnly);
        }

        /// <summary>
        /// True when a managed database's sheet set has this name.
        /// </summary>
        public bool IsManagedDatabse(string sDatabaseName)
        {
            return null != getDatabaseByName(sDatabaseName);
        }

        internal bool IsManagedDatabse(AcSmDatabase db)
        {
            if (null == db)
                return false;
            string sID = db.GetObjectId().GetHandle();
            return m_ManagedDatabases.Contains(sID);
        }

        /// <summary>
        /// Only one pair is held, so a new call replaces the previous one. The path is lowered here
        /// to match the comparison in getODMAIDfromDefferedToAttach.
        /// </summary>
        public void AddFileNameToODMAidPair(string sFilePathName, string sODMAid)
        {
            m_sImportLayoutODMAID = sODMAid;
            m_sImportLayoutPath = sFilePathName.ToLower();
        }

        /// <summary>
        /// Always sets the new-sheet location. ODMAID and Dms Location are written only if the
        /// folder moniker lookup succeeds. With bChangeNested it recurses into directly owned
        /// subsets, giving each the same path and folder ID.
        /// </summary>
        private void SetPathForSheetSubset(IAcSmSubset sheetset, string sNewPath, string sFolderODMAId, bool bChangeNested)
        {
            AcSmFileReference newFileRef = new AcSmFileReference();
            newFileRef.InitNew(sheetset.GetDatabase());
            newFileRef.SetFileName(sNewPath);
            sheetset.SetNewSheetLocation(newFileRef);
            StringBuilder sMoniker = new StringBuilder(255);
            sMoniker.Append("ODM_PW_MONIKER");
            if (odmaClient.ErrorCodes.ODMACL_Success == odmaClient.NativeMethods.odmaFolderGetInfo(sFolderODMAId, (int)odmaClient.ODMFUNCTIONODMGETINFO.ODM_PW_MONIKER, sMoniker, 255))
            {
                SetProperty(sheetset, DmsPropertyFlags, "ODMAID", sFolderODMAId);
                SetProperty(sheetset, DmsPropertyFlags, "Dms Location", sMoniker.ToString());
            }

            if (bChangeNested)
            {
                object[] iOwnedObjects;
                sheetset.GetDirectlyOwnedObjects(out iOwnedObjects);
                foreach (object each in iOwnedObjects)
                {
                    IAcSmSubset subset = each as IAcSmSubset;
                    if (null != subset)
                        SetPathForSheetSubset(subset, sNewPath, sFolderODMAId, bChangeNested);
                }
            }
        }

        /// <summary>
        /// A path ending in '::' targets LastCreatedSheetset. It is accepted only when its owner is
        /// the subset named by the path with every '::' removed. A missing path is then taken from
        /// that parent, and a missing folder ID from the nearest subset, starting at the parent,
        /// that has an ODMAID property.
        /// </summary>
        public void SetPathForSheetSubset(string PathInTree, string sNewPath, string sFolderODMAId, bool bChangeNested)
        {
            IAcSmSubset subset = null;
            if (PathInTree.EndsWith("::"))
            {
                if (null == LastCreatedSheetset)
                    return;
                IAcSmSubset parentSubSet = findSheeSubSettByPathinTree(PathInTree.Replace("::", ""));
                if ((object)LastCreatedSheetset.GetOwner() != parentSubSet)
                    return;
                if (string.IsNullOrEmpty(sNewPath))
                    sNewPath = parentSubSet.GetNewSheetLocation().GetFileName();
                if (string.IsNullOrEmpty(sFolderODMAId))
                {
                    AcSmCustomPropertyValue val = null;
                    while (null == val && null != parentSubSet)
                    {
                        val = parentSubSet.GetCustomPropertyBag().GetProperty("ODMAID");
                        parentSubSet = parentSubSet.GetOwner() as IAcSmSubset;
                    }
                    if (null != val && null != val.GetValue())
                        sFolderODMAId = val.GetValue().ToString();
                }
                subset = LastCreatedSheetset;

            }
            else
            {
                subset = findSheeSubSettByPathinTree(PathInTree);
            }

            if (null == subset)
                return;
            AcSmDatabase db = subset.GetDatabase();
            try
            {
                // The lock is taken only when the database is unlocked, while UnlockDb in finally
                // runs either way.
                if (db.GetLockStatus() == AcSmLockStatus.AcSmLockStatus_UnLocked)
                    db.LockDb(db);
                SetPathForSheetSubset(subset, sNewPath, sFolderODMAId, bChangeNested);
            }
            finally
            {
                db.UnlockDb(db, true);
            }
        }

        /// <summary>
        /// Writes TemplateODMAID on the subset and, with bChangeNested, on every directly owned
        /// subset, recursively.
        /// </summary>
        internal void SetTemplateForSheetSubset(IAcSmSubset sheetset, string sTemplateODMAId, bool bChangeNested)
        {
            SetProperty(sheetset, DmsPropertyFlags, "TemplateODMAID", sTemplateODMAId);
            if (bChangeNested)
            {
                object[] iOwnedObjects;
                sheetset.GetDirectlyOwnedObjects(out iOwnedObjects);
                foreach (object each in iOwnedObjects)
                {
                    IAcSmSubset subset = each as IAcSmSubset;
                    if (null != subset)
                        SetTemplateForSheetSubset(subset, sTemplateODMAId, bChangeNested);
                }
            }
        }

        /// <summary>
        /// Same '::' handling as SetPathForSheetSubset: a missing template ID is inherited from the
        /// nearest subset, starting at the parent, that carries TemplateODMAID.
        /// </summary>
        public void SetTemplateForSheetSubset(string PathInTree, string sTemplateODMAId, bool bChangeNested)
        {
            IAcSmSubset subset = null;
            if (PathInTree.EndsWith("::"))
            {
                if (null == LastCreatedSheetset)
                    return;
                IAcSmSubset parentSubSet = findSheeSubSettByPathinTree(PathInTree.Replace("::", ""));
                if ((object)LastCreatedSheetset.GetOwner() != parentSubSet)
                    return;
                if (string.IsNullOrEmpty(sTemplateODMAId))
                {
                    AcSmCustomPropertyValue val = null;
                    while (null == val && null != parentSubSet)
                    {
                        val = parentSubSet.GetCustomPropertyBag().GetProperty("TemplateODMAID");
                        parentSubSet = parentSubSet.GetOwner() as IAcSmSubset;
                    }
                    if (null != val && null != val.GetValue())
                        sTemplateODMAId = val.GetValue().ToString();
                }
                subset = LastCreatedSheetset;
            }
            else
            {
                subset = findSheeSubSettByPathinTree(PathInTree);
            }

            if (null == subset)
                return;
            AcSmDatabase db = subset.GetDatabase();
            try
            {
                if (db.GetLockStatus() == AcSmLockStatus.AcSmLockStatus_UnLocked)
                    db.LockDb(db);
                SetTemplateForSheetSubset(subset, sTemplateODMAId, bChangeNested);
            }
            finally
            {
                db.UnlockDb(db, true);
            }
        }

        /// <summary>
        /// Issues a new ID and binds it to the path even when the database is not managed. For a
        /// managed database, the ID is added to usedDocumentIDs at most once.
        /// </summary>
        internal void AddCurrentDocumentToDatabase(AcSmDatabase db, string sDocumentPath)
        {
            IntPtr id = GetNextSheetSetID();
            odmaClient.NativeMethods.currentDocumentSetID(id, sDocumentPath);
            DmsOnOffCommandHandler.RaiseCanExecuteChanged();

            string sDBID = db.GetObjectId().GetHandle();
            if (m_ManagedDatabases.Contains(sDBID))
            {
                SheetSetDBDescriptor descr = m_ManagedDatabases[sDBID] as SheetSetDBDescriptor;
                if (!descr.usedDocumentIDs.Contains(id))
                    descr.usedDocumentIDs.Add(id);
            }
        }

        /// <summary>
        /// Returns early when the subset prompts for a template, or when the local template file
        /// exists and no update is asked for. Otherwise it opens the TemplateODMAID document
        /// read-only and silently, records the opened copy as used, and points the default template
        /// layout at the local path under the database lock.
        /// </summary>
        public void FetchDefaultTemplate(string PathInTree, bool bUpdateCopy)
        {
            odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_TRACE, "SheetSetMgr.FetchDefaultTemplate");
            IAcSmSubset sheetset = findSheeSubSettByPathinTree(PathInTree);
            if (null == sheetset)
                return;
            if (sheetset.GetPromptForDwt())
                return; // overriding template for sheets exists
            if (!bUpdateCopy && System.IO.File.Exists(sheetset.GetDefDwtLayout().GetFileName()))
                return; // copy exist, no update requested
            AcSmCustomPropertyValue val = sheetset.GetCustomPropertyBag().GetProperty("TemplateODMAID");
            if (null != val && null != val.GetValue())
            {
                StringBuilder sNewDWTPath = new StringBuilder(255);
                odmaClient.DocumentOpenMode openMode = odmaClient.DocumentOpenMode.DOCUMENTOPEN_ReadOnly;
                if (odmaClient.ErrorCodes.ODMACL_Success == odmaClient.NativeMethods.documentOpen(val.GetValue().ToString(), sNewDWTPath, 255, odmaClient.ODM_SILENT, ref openMode, odmaClient.DocumentType.DOCUMENTTYPE_Default))
                {
                    AddCurrentDocumentToDatabase(sheetset.GetDatabase(), sNewDWTPath.ToString());
                    try
                    {
                        sheetset.GetDatabase().LockDb(sheetset.GetDatabase());
                        AcSmAcDbLayoutReference curDwtLayout = sheetset.GetDefDwtLayout();
                        curDwtLayout.SetFileName(sNewDWTPath.ToString());
                        sheetset.SetDefDwtLayout(curDwtLayout);
                    }
                    finally
                    {
                        sheetset.GetDatabase().UnlockDb(sheetset.GetDatabase(), true);
                    }
                }
            }
        }

        /// <summary>
        /// The GUID is taken from 8 characters before the first '-' up to the first '!', and it
        /// must parse as a Guid. For text made of a prefix, a 36-character GUID and '!', the slice
        /// is exactly the GUID. With no dash, the start index is -9, so the method returns false.
        /// </summary>
        private bool IsValidOdmaGuid(string odmaId)
        {
            int iGuidEnd = odmaId.IndexOf('!');
            int iGuidStart = odmaId.IndexOf('-') - 8;
            if (iGuidStart <= 0 || iGuidEnd <= 0) 
                return false;
            string guidText = odmaId.Substring(iGuidStart, iGuidEnd - iGuidStart);
            try
            {
                Guid g = new Guid(guidText);
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Returns empty when the input is missing, the database is unmanaged, or the folder lookup
        /// fails. Returns null when an ID lacks the prefix, the GUID slot or '!', or when the GUIDs
        /// are invalid. Callers read null as 'keep the original'.
        /// </summary>
        private string getActualizedOdmaId(IAcSmSubset sheetset, String odmaId)
        {
            if (sheetset == null || string.IsNullOrEmpty(odmaId))
                return String.Empty;
            if (!odmaId.StartsWith(prefixOdmaId))
                return null;
            if (!m_ManagedDatabases.ContainsKey(sheetset.GetDatabase().GetObjectId().GetHandle()))
                return String.Empty;
            SheetSetDBDescriptor descr = m_ManagedDatabases[sheetset.GetDatabase().GetObjectId().GetHandle()] as SheetSetDBDescriptor;
            StringBuilder sFdrODMAID = new StringBuilder(255);
            sFdrODMAID.Append("DOC_FOLDER_ODMAID");
            if (odmaClient.ErrorCodes.ODMACL_Success != odmaClient.NativeMethods.documentGetInfo(descr.dbDocumentID, (int)odmaClient.ODMFUNCTIONODMGETINFO.ODM_PW_MONIKER, sFdrODMAID, 255))
                return String.Empty;
            string docFdrODMAID = sFdrODMAID.ToString();
            if (!docFdrODMAID.StartsWith(prefixOdmaId))
                return null; // if document folder id is not ODMA ID
            // Both GUID starts are found the same way as in IsValidOdmaGuid, 8 characters before
            // the first dash.
            int iGuidStart1 = docFdrODMAID.IndexOf('-') - 8;
            int iGuidStart2 = odmaId.IndexOf('-') - 8;
            if (iGuidStart2 <= 0 || iGuidStart1 <= 0)
                return null; // template or document ODMAId has no expected ODMA GUID
            int iDbIdEnd2 = odmaId.IndexOf('!');
            int iDbIdStart1 = docFdrODMAID.IndexOf('!');
            if (iDbIdEnd2 <= 0 || iDbIdStart1 <= 0)
                return null; // document or template ODMAId has no expected ODMA !ID
            // The suffixes compared are the text from '!' to the end, '!' included, compared
            // ignoring case.
            string sDbId2 = odmaId.Substring(iDbIdEnd2);
            string sDbId1 = docFdrODMAID.Substring(iDbIdStart1);
            if (string.Compare(sDbId2, sDbId1, true) != 0)
            {// template has a different database id string
                if (!IsValidOdmaGuid(odmaId) || !IsValidOdmaGuid(docFdrODMAID))
                    return null; // invalid GUIDS, no change requested
                // Keeps the template's prefix and GUID and grafts on the document folder's suffix.
                // Example: template P+G1+'!a' with folder P+G2+'!b' gives P+G1+'!b'.
                string sGuid = odmaId.Substring(iGuidStart2, iDbIdEnd2 - iGuidStart2);
                return odmaId.Substring(0, iGuidStart2) + sGuid + docFdrODMAID.Substring(iDbIdStart1);
            }
            return odmaId;
        }

        /// <summary>
        /// Returns empty when there is no TemplateODMAID, or when the subset prompts for a template
        /// and bIgnoreDisabledDwt is false. Otherwise the result is 'layoutname(moniker)'.
        /// </summary>
        public string getTemplateLocation(string PathInTree, bool bIgnoreDisabledDwt)
        {
            IAcSmSubset sheetset = findSheeSubSettByPathinTree(PathInTree);
            if (null == sheetset)
                return "";
            AcSmCustomPropertyValue val = sheetset.GetCustomPropertyBag().GetProperty("TemplateODMAID");
            if (null == val || null == val.GetValue() || (sheetset.GetPromptForDwt() && !bIgnoreDisabledDwt))
                return "";
            string dwtODMAID = val.GetValue().ToString();
            if (string.IsNullOrEmpty(dwtODMAID))
                return "";
            // A null from getActualizedOdmaId falls back to the stored ID, unless
            // bIgnoreDisabledDwt is true, in which case an empty ID is looked up.
            dwtODMAID = (getActualizedOdmaId(sheetset, dwtODMAID)) ?? (bIgnoreDisabledDwt? "" : dwtODMAID);
            StringBuilder sDWTMoniker = new StringBuilder(255);
            sDWTMoniker.Append("ODM_PW_MONIKER");
            if (odmaClient.ErrorCodes.ODMACL_Success == odmaClient.NativeMethods.odmaDocumentGetInfo(dwtODMAID, 
                (int)odmaClient.ODMFUNCTIONODMGETINFO.ODM_PW_MONIKER, sDWTMoniker, 255))
                return sheetset.GetDefDwtLayout().GetName() + "(" + sDWTMoniker.ToString() + ")";
            return "";
        }

        /// <summary>
        /// Normalises '/' to '\' and checks the pw: prefix. It then compares the first segment
        /// after the prefix, up to the next backslash, of this moniker and the sheet set document's
        /// moniker, ignoring case. On a match the input is returned unchanged, original slashes
        /// included; otherwise empty.
        /// </summary>
        private string getActualizedMoniker(IAcSmSubset sheetset, string moniker)
        {
            if (sheetset == null || string.IsNullOrEmpty(moniker))
                return String.Empty;
            string sPathMoniker = moniker.Replace('/', '\\');
            if (!sPathMoniker.StartsWith(prefixMoniker))
                return null;
            if (!m_ManagedDatabases.ContainsKey(sheetset.GetDatabase().GetObjectId().GetHandle()))
                return String.Empty;
            SheetSetDBDescriptor descr = m_ManagedDatabases[sheetset.GetDatabase().GetObjectId().GetHandle()] as SheetSetDBDescriptor;
            StringBuilder sPathMonikerDoc = new StringBuilder(255);
            sPathMonikerDoc.Append("ODM_PW_MONIKER");
            if (odmaClient.ErrorCodes.ODMACL_Success != odmaClient.NativeMethods.documentGetInfo(descr.dbDocumentID, 
                (int)odmaClient.ODMFUNCTIONODMGETINFO.ODM_PW_MONIKER, sPathMonikerDoc, 255))
                return String.Empty;
            string docPathMoniker = sPathMonikerDoc.ToString().Replace('/', '\\');
            sPathMoniker = sPathMoniker.Substring(prefixMoniker.Length, sPathMoniker.Length - prefixMoniker.Length);
            docPathMoniker = docPathMoniker.Substring(prefixMoniker.Length, docPathMoniker.Length - prefixMoniker.Length);

            if (string.Compare(sPathMoniker.Substring(0, sPathMoniker.IndexOf('\\')), docPathMoniker.Substring(0, docPathMoniker.IndexOf('\\')), true) != 0)
                return String.Empty;
            return moniker;
        }

        /// <summary>
        /// Prefers the stored Dms Location, passed through getActualizedMoniker. Without one, it
        /// tries ODMAID as a folder, actualized or raw when actualizing returns null, then the
        /// folder mapped from the new-sheet location path. If neither resolves, it returns empty.
        /// </summary>
        public string getSubsetLocation(string PathInTree)
        {
            IAcSmSubset sheetset = findSheeSubSettByPathinTree(PathInTree);
            if (null == sheetset)
                return "";
            AcSmCustomPropertyValue val = sheetset.GetCustomPropertyBag().GetProperty("Dms Location");
            if (null == val || null == val.GetValue())
            {
                val = sheetset.GetCustomPropertyBag().GetProperty("ODMAID");
                if (null != val)
                {
                    string actualizedOdmaId = getActualizedOdmaId(sheetset, val.GetValue().ToString());
                    if (actualizedOdmaId == null)
                        actualizedOdmaId = val.GetValue().ToString();
                    StringBuilder sSubFdrMnkr = new StringBuilder(255);
                    sSubFdrMnkr.Append("ODM_PW_MONIKER");
                    if (odmaClient.ErrorCodes.ODMACL_Success == odmaClient.NativeMethods.odmaFolderGetInfo(actualizedOdmaId, (int)odmaClient.ODMFUNCTIONODMGETINFO.ODM_PW_MONIKER, sSubFdrMnkr, 255))
                        return sSubFdrMnkr.ToString();
                }
                // A trailing backslash is appended to the location before it is mapped to a folder
                // ID. A result of 0 skips the lookup.
                int dir_id = SheetSetProcessor.GetDirectoryIdFromPath(sheetset.GetNewSheetLocation().GetFileName() + "\\");
                StringBuilder sSubFdrOdmaId = new StringBuilder(255);
                if (0 != dir_id && odmaClient.NativeMethods.odmaGetFolderODMAID(dir_id, sSubFdrOdmaId, sSubFdrOdmaId.Capacity))
                {
                    StringBuilder sSubFdrMnkr = new StringBuilder(255);
                    sSubFdrMnkr.Append("ODM_PW_MONIKER");
                    if (odmaClient.ErrorCodes.ODMACL_Success == odmaClient.NativeMethods.odmaFolderGetInfo(sSubFdrOdmaId.ToString(), (int)odmaClient.ODMFUNCTIONODMGETINFO.ODM_PW_MONIKER, sSubFdrMnkr, 255))
                        return sSubFdrMnkr.ToString();
                }
                return "";
            }
            return getActualizedMoniker(sheetset, val.GetValue().ToString());
        }

        /// <summary>
        /// Resolves the sheet's ODMAID through its SheetID reference and returns the buffer after
        /// the moniker lookup.
        /// </summary>
        public string getSheetLocation(string PathInTree)
        {
            IAcSmSheet sheet = findSheetByPathinTree(PathInTree);
            if (null == sheet)
                return "";
            string ODMAID = GetSheetODMAID(sheet);
            if (ODMAID == "")
                return "";
            StringBuilder sAttrValue = new StringBuilder(255);
            sAttrValue.Append("ODM_PW_MONIKER");
            odmaClient.NativeMethods.odmaDocumentGetInfo(ODMAID, (int)odmaClient.ODMFUNCTIONODMGETINFO.ODM_PW_MONIKER, sAttrValue, 255);
            return sAttrValue.ToString();
        }

        /// <summary>
        /// Checks the ReadOnly attribute of the local layout file, not any DMS state.
        /// </summary>
        public bool isSheetFileReadOnly(string PathInTree)
        {
            IAcSmSheet sheet = findSheetByPathinTree(PathInTree);
            if (null == sheet)
                return false;
            return (System.IO.File.GetAttributes(sheet.GetLayout().GetFileName()) & System.IO.FileAttributes.ReadOnly) == System.IO.FileAttributes.ReadOnly;
        }

        /// <summary>
        /// Returns the stored template ID as is, without the actualizing that getTemplateLocation
        /// applies.
        /// </summary>
        public string getTemplateODMAID(string PathInTree)
        {
            IAcSmSubset sheetset = findSheeSubSettByPathinTree(PathInTree);
            if (null == sheetset)
                return "";
            AcSmCustomPropertyValue val = sheetset.GetCustomPropertyBag().GetProperty("TemplateODMAID");
            if (null == val || null == val.GetValue())
                return "";
            return val.GetValue().ToString();
        }

        /// <summary>
        /// Returns the stored folder ID as is; getSubsetLocation is the variant that actualizes it.
        /// </summary>
        public string getSubsetODMAID(string PathInTree)
        {
            IAcSmSubset sheetset = findSheeSubSettByPathinTree(PathInTree);
            if (null == sheetset)
                return "";
            AcSmCustomPropertyValue val = sheetset.GetCustomPropertyBag().GetProperty("ODMAID");
            if (null == val || null == val.GetValue())
                return "";
            return val.GetValue().ToString();
        }


        /// <summary>
        /// Closes the DMS document of a managed database, looked up by sheet set name.
        /// </summary>
        public void CloseDatabase(string sDatabaseName)
        {
            AcSmDatabase db = getDatabaseByName(sDatabaseName);
            if (null != db)
                CloseDatabase(db, false);
        }

        /// <summary>
        /// Same as CloseDatabase by name, but the DMS document is deleted instead of closed.
        /// </summary>
        public void CloseDeleteDatabase(string sDatabaseName)
        {
            AcSmDatabase db = getDatabaseByName(sDatabaseName);
            if (null != db)
                CloseDatabase(db, true);
        }

        /// <summary>
        /// The index counts every database in the COM manager's enumeration, managed or not, and
        /// CloseDatabase then ignores unmanaged ones. An index at or past the count does nothing.
        /// </summary>
        public void CloseDatabaseByIndex(int iDBIndex)
        {
            IAcSmEnumDatabase iter = m_SSM.GetDatabaseEnumerator();
            AcSmDatabase db = null;
            ArrayList databases = new ArrayList();
            while (null != (db= iter.Next()))
                databases.Add(db);
            if (databases.Count > iDBIndex)
				CloseDatabase(databases[iDBIndex] as AcSmDatabase, false);
        }

        /// <summary>
        /// Returns IntPtr.Zero when the name matches no managed database.
        /// </summary>
        public IntPtr getDatabaseDocumentID(string sDatabaseName)
        {
            AcSmDatabase db = getDatabaseByName(sDatabaseName);
            if (null == db)
                return IntPtr.Zero;
            string sID = db.GetObjectId().GetHandle();
            if (m_ManagedDatabases.Contains(sID))
            {
                SheetSetDBDescriptor descr = m_ManagedDatabases[sID] as SheetSetDBDescriptor;
                return descr.dbDocumentID;
            }
            return IntPtr.Zero;
        }

        /// <summary>
        /// Sends an ON or OFF switch string through documentSetInfo, and only for a managed
        /// database. CorrectDocumentPaths turns it on and UnRegisterDatabase turns it off.
        /// </summary>
        internal void SetReadOnlyForInaccessibleSheets(AcSmDatabase db, bool bSet)
        {
            odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_TRACE, "SheetSetMgr.SetReadOnlyForInaccessibleSheets");
            string sID = db.GetObjectId().GetHandle();
            if (m_ManagedDatabases.Contains(sID))
            {
                SheetSetDBDescriptor descr = m_ManagedDatabases[sID] as SheetSetDBDescriptor;
                if(bSet)
                    odmaClient.NativeMethods.documentSetInfo(descr.dbDocumentID, (int)odmaClient.ODMFUNCTIONODMGETINFO.ODM_PW_MONIKER, "DOC_METHOD_SET_RO_FOR_NA_REF=ON");
                else
                    odmaClient.NativeMethods.documentSetInfo(descr.dbDocumentID, (int)odmaClient.ODMFUNCTIONODMGETINFO.ODM_PW_MONIKER, "DOC_METHOD_SET_RO_FOR_NA_REF=OFF");
            }
        }


        public void SetReadOnlyForInaccessibleSheets(string sDatabaseName, bool bSet)
        {
            AcSmDatabase db = getDatabaseByName(sDatabaseName);
            if (null != db)
                SetReadOnlyForInaccessibleSheets(db, bSet);
        }
        
        /// <summary>
        /// Returns the DMS location of the alternate page setup file, or empty when there is none.
        /// </summary>
        public string getPageSetupLocation(string sDatabaseName)
        {
            AcSmDatabase db = getDatabaseByName(sDatabaseName);
            if (null == db)
                return "";
            IAcSmFileReference val = db.GetSheetSet().GetAltPageSetups();
            if (null == val)
                return "";
            return SheetSetProcessor.GetFileDMSLocation(val.GetFileName());
        }

        /// <summary>
        /// Returns 'blockname(location)' only when the label block's file has a DMS location;
        /// otherwise empty.
        /// </summary>
        public string getLabelBlockLocation(string sDatabaseName)
        {
            AcSmDatabase db = getDatabaseByName(sDatabaseName);
            if (null == db)
                return "";
            AcSmAcDbBlockRecordReference blk = db.GetSheetSet().GetDefLabelBlk();
            if (null == blk)
                return "";
            string location = SheetSetProcessor.GetFileDMSLocation(blk.GetFileName());
            if (location.Length > 0)
                return blk.GetName() + "(" + location + ")";
            
            return "";
        }

        /// <summary>
        /// Each callout block adds 'name(location);', using the local file name when no DMS
        /// location exists. Two blocks give 'A(x);B(c:\b.dwg);', with the trailing semicolon kept.
        /// </summary>
        public string getCalloutBlocksLocations(string sDatabaseName)
        {
            string sResult = "";
            AcSmDatabase db = getDatabaseByName(sDatabaseName);
            if (null == db)
                return "";
            IAcSmCalloutBlocks callout_blocks = db.GetSheetSet().GetCalloutBlocks();
            if (null == callout_blocks)
                return "";
            IAcSmEnumAcDbBlockRecordReference blk_enum = callout_blocks.GetEnumerator();
            AcSmAcDbBlockRecordReference aBlk = null;
            while (null != (aBlk = blk_enum.Next()))
            {
                string location = SheetSetProcessor.GetFileDMSLocation(aBlk.GetFileName());
                if (location.Length > 0)
                    sResult += aBlk.GetName() + "(" + location + ");";
                else
                    sResult += aBlk.GetName() + "(" + aBlk.GetFileName() + ");";
            }
            return sResult;
        }

        /// <summary>
        /// With no publish options, DWFx is reported. Otherwise the stored format number is cast
        /// directly to PublishFormat.
        /// </summary>
        public PublishFormat getSheetSetPublishFormat(string sDatabaseName)
        {
            AcSmPublishOptionsClass opt = getPublishOptions(sDatabaseName);
            if (null == opt)
                return PublishFormat.DWFx;
            return (PublishFormat)opt.GetEplotFormat();
        }

        /// <summary>
        /// Counts sheet set bag properties whose flags include every CUSTOM_SHEET_PROP bit. obj and
        /// sKey are reset before each Next call, so a null obj after the call ends the loop.
        /// </summary>
        public int getSheetPropertiesCount(string sDatabaseName)
        {
            AcSmDatabase db = getDatabaseByName(sDatabaseName);
            if (null == db)
                return 0;
            IAcSmEnumProperty sheetSetPorperties = db.GetSheetSet().GetCustomPropertyBag().GetPropertyEnumerator();
            AcSmCustomPropertyValue obj = null;
            string sKey = null;
            sheetSetPorperties.Next(ref sKey, ref obj);
            int iResult = 0;
            while (null != obj)
            {
                if ((int)PropertyFlags.CUSTOM_SHEET_PROP == ((int)obj.GetFlags() & (int)PropertyFlags.CUSTOM_SHEET_PROP))
                    iResult++;
                obj = null;
                sKey = null;
                sheetSetPorperties.Next(ref sKey, ref obj);
            }
            return iResult;
        }

        /// <summary>
        /// Returns 'moniker (version)' for a managed database. It is empty if the lookup fails or
        /// returns nothing.
        /// </summary>
        public string getDatabaseLocationWithVersion(string sDatabaseName)
        {
            AcSmDatabase db = getDatabaseByName(sDatabaseName);
            if (null == db)
                return "";
            string id = db.GetObjectId().GetHandle();
            if (!m_ManagedDatabases.Contains(id))
                return "";           
            SheetSetDBDescriptor descr = m_ManagedDatabases[id] as SheetSetDBDescriptor;
            StringBuilder sAttrValue = new StringBuilder(255);
            sAttrValue.Append("ODM_PW_MONIKER");
            if (odmaClient.ErrorCodes.ODMACL_Success != odmaClient.NativeMethods.documentGetInfo(descr.dbDocumentID, (int)odmaClient.ODMFUNCTIONODMGETINFO.ODM_PW_MONIKER, sAttrValue, 255))
                return "";
            if (sAttrValue.Length > 0)
                return sAttrValue + " (" + db.GetDbVersion() + ")";
 
            return "";
        }

        /// <summary>
        /// Returns 'layoutname(moniker)' and checks the lookup result, returning empty on failure.
        /// </summary>
        public string getSheetLayoutLocation(string sSheetPath)
        {
            IAcSmSheet sheet = findSheetByPathinTree(sSheetPath);
            if (null == sheet)
                return "";
            string ODMAID = GetSheetODMAID(sheet);
            if (ODMAID == "")
                return "";
            StringBuilder sAttrValue = new StringBuilder(255);
            sAttrValue.Append("ODM_PW_MONIKER");
            if (odmaClient.ErrorCodes.ODMACL_Success != odmaClient.NativeMethods.odmaDocumentGetInfo(ODMAID, (int)odmaClient.ODMFUNCTIONODMGETINFO.ODM_PW_MONIKER, sAttrValue, 255))
                return "";
            return sheet.GetLayout().GetName() + "(" + sAttrValue.ToString() +")";
        }
          
        /// <summary>
        /// Rebinds an existing sheet reference to another layout document while keeping its
        /// SheetID. A SheetID that does not parse makes the method return quietly, because TryParse
        /// is used here.
        /// </summary>
        public void setNewLayoutForSheet(string sSheetPath, string sLayoutODMAID, string sNewLayoutPath)
        {
            IAcSmSheet sheet = findSheetByPathinTree(sSheetPath);
            if (null == sheet)
                return;
            string dbID = sheet.GetDatabase().GetObjectId().GetHandle();
            if (m_ManagedDatabases.Contains(dbID))
            {
                SheetSetDBDescriptor descr = m_ManagedDatabases[dbID] as SheetSetDBDescriptor;
                AcSmCustomPropertyValue sheetRefID = sheet.GetCustomPropertyBag().GetProperty("SheetID");
                if (null == sheetRefID || null == sheetRefID.GetValue())
                    return;
                ulong i_sheetRefID;                
                if (!ulong.TryParse(sheetRefID.GetValue() as string, out i_sheetRefID))
                    return;

                // Case with an empty ODMAID and a layout file that has no DMS location. Dms
                // Location is cleared under lock, and the old reference is detached with no new
                // one attached.
                if (sLayoutODMAID.Length == 0 && SheetSetProcessor.GetFileDMSLocation(sheet.GetLayout().GetFileName()).Length == 0)
                {//change in user mod, reference on server, don't need to delete new reference
                    try
                    {
                        descr.Database.LockDb(descr.Database);
                        SetProperty(sheet, DmsPropertyFlags, "Dms Location", String.Empty);
                    }
                    finally
                    {
                        descr.Database.UnlockDb(descr.Database, true);
                    }
                    DeleteSheet(descr.Database, sheet);//need to delete previous references
                    return;
                }
                StringBuilder sAttrValue = new StringBuilder(255);
                sAttrValue.Append("ODM_PW_MONIKER");
                // The new document must resolve to a moniker before anything is detached, so a bad
                // ID leaves the old reference in place.
                if (odmaClient.ErrorCodes.ODMACL_Success != odmaClient.NativeMethods.odmaDocumentGetInfo(sLayoutODMAID, (int)odmaClient.ODMFUNCTIONODMGETINFO.ODM_PW_MONIKER, sAttrValue, 255))
                    return;
                DeleteSheet(descr.Database, sheet);//need to delete previous references
                // The new document is attached under the same reference ID that was just detached,
                // so the stored SheetID stays valid.
                odmaClient.NativeMethods.documentReferenceAttach(descr.dbDocumentID, sLayoutODMAID, i_sheetRefID, odmaClient.OdmaReferenceType.REFERENCETYPE_Sheet, 0, 0);
                try
                {
                    descr.Database.LockDb(descr.Database);
                    SetProperty(sheet, DmsPropertyFlags, "Dms Location", sAttrValue.ToString());
                    SetProperty(sheet, DmsPropertyFlags, "SheetID", i_sheetRefID.ToString());
                }
                finally
                {
                    descr.Database.UnlockDb(descr.Database, true);
                }
                odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "Existing sheet:" + sNewLayoutPath + "(" + sLayoutODMAID + ")");
                odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "Is referenced as " + i_sheetRefID.ToString() + "refelm");
                StringBuilder sOpenedPath = new StringBuilder(255);
                // The reference is opened at the new layout path.
                odmaClient.NativeMethods.documentReferenceOpen(descr.dbDocumentID, sNewLayoutPath, sOpenedPath, sOpenedPath.Capacity, 
                    i_sheetRefID, IntPtr.Zero, 0, 
                    odmaClient.OdmaReferenceType.REFERENCETYPE_Sheet, false, false, false, false);
            }
        }

        /// <summary>
        /// Asks the native layer for each descriptor's document ID and compares it with exact case.
        /// Descriptors whose lookup fails are skipped.
        /// </summary>
        public bool ODMAIdIsManagedDatabase(string sODMAID)
        {
            foreach (SheetSetDBDescriptor descr in m_ManagedDatabases.Values)
            {
                StringBuilder sDocODMAID = new StringBuilder(255);
                StringBuilder sPath = new StringBuilder(255);
                if (odmaClient.ErrorCodes.ODMACL_Success == odmaClient.NativeMethods.documentGetIDAndPath(descr.dbDocumentID, sDocODMAID, sDocODMAID.Capacity, sPath, sPath.Capacity))
                {
                    if (sDocODMAID.ToString() == sODMAID)
                        return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Returns the file name only for a managed database, otherwise empty.
        /// </summary>
        public string getDatabasePath(string sDatabaseName)
        {
            AcSmDatabase db = getDatabaseByName(sDatabaseName);
            if (null == db)
                return "";
            string id = db.GetObjectId().GetHandle();
            if (m_ManagedDatabases.Contains(id))
                return db.GetFileName();
            return "";
        }

        /// <summary>
        /// Compares the descriptor's FileName ignoring case. The descriptors built in this file get
        /// a lower-cased file name.
        /// </summary>
        public SheetSetDBDescriptor getDatabaseDescrByFilePath(string sDatabasePath)
        {
            foreach (SheetSetDBDescriptor each in m_ManagedDatabases.Values)
            {
                if (each.FileName.ToLower() == sDatabasePath.ToLower())
                    return each;
            }
            return null;
        }

        public SheetSetDBDescriptor getDatabaseDescrByAcSmDatabase(AcSmDatabase db)
        {
            string id = db.GetObjectId().GetHandle();
            if (m_ManagedDatabases.Contains(id))
                return m_ManagedDatabases[id] as SheetSetDBDescriptor;
            return null;
        }

        public SheetSetDBDescriptor getDatabaseDescrByName(string sDatabaseName)
        {
            AcSmDatabase db = getDatabaseByName(sDatabaseName);
            if (null == db)
                return null;
            string id = db.GetObjectId().GetHandle();
            if (m_ManagedDatabases.Contains(id))
                return m_ManagedDatabases[id] as SheetSetDBDescriptor;
            return null;
        }
        #endregion 

        #region Many sheet update routines
        /// <summary>
        /// Updaters are supplied from outside through the setters below. Dispose clears the title
        /// block updater.
        /// </summary>
        private IDWGTitleblockUpdater m_TbUpdater = null;
        private IXrefPathUpdater m_pathUpdater=null;
        public void setTileBlockUpdater(IDWGTitleblockUpdater updater)
        {
            m_TbUpdater = updater;
        }

        public void setXrefPathUpdater(IXrefPathUpdater updater)
        {
            m_pathUpdater = updater;
        }

        internal IXrefPathUpdater PathUpdater
        {
            get { return m_pathUpdater; }
        }

        /// <summary>
        /// Only the iterator construction with a SheetTbUpdater is done here, and the method always
        /// returns true. OpenDatabase and ImportSheetSet call this overload directly, without the
        /// updater check of the public overload.
        /// </summary>
        internal bool updateTBsInDatabase(AcSmDatabase db, TBUpdateType type)
        {
            SheetSetIterator iter = new SheetSetIterator(db, null, new SheetTbUpdater(this, type), null);
            return true;
        }

        /// <summary>
        /// Returns false without an updater, with an empty name, or for an unmanaged database.
        /// </summary>
        public bool updateTBsInDatabase(string sDatabaseName, TBUpdateType type)
        {
            if (null == m_TbUpdater || "" == sDatabaseName)
                return false;
            AcSmDatabase db = getDatabaseByName(sDatabaseName);
            if (null == db)
                return false;
            string id = db.GetObjectId().GetHandle();
            if (!m_ManagedDatabases.Contains(id))
                return false;
            return updateTBsInDatabase(db, type);
        }

        /// <summary>
        /// Needs an updater, a non-empty ODMAID from the sheet's reference and a non-empty layout
        /// path before handing off to UpdateTitleblocks.
        /// </summary>
        internal bool updateTBsInSheet(IAcSmSheet sheet, TBUpdateType type)
        {
            if (null == m_TbUpdater || null == sheet)
                return false;
            string sODMAID = GetSheetODMAID(sheet);
            string sSheetPath = sheet.GetLayout().GetFileName();
            if (sODMAID == "" || sSheetPath == "")
                return false;
            return m_TbUpdater.UpdateTitleblocks(sSheetPath, sODMAID, type);
        }

        public bool updateTBsInSheet(string sSheetPath, TBUpdateType type)
        {
            if (null == m_TbUpdater || sSheetPath == "")
                return false;
            IAcSmSheet sheet = findSheetByPathinTree(sSheetPath);
            return updateTBsInSheet(sheet, type);
        }
        #endregion

        #region Import sheet set document

        /// <summary>
        /// Creates a DMS document for the file in the folder mapped from its directory; the folder
        /// path is the folder moniker, a backslash and the folder name. It returns empty when any
        /// of the first four steps fails, and otherwise whatever SaveAs wrote into its buffer.
        /// </summary>
        internal string ImportDocument(string documentPath, string name, bool leaveCheckedOut)
        {
            StringBuilder sNewDocPath = new StringBuilder(255);
            odmaClient.ErrorCodes ret = odmaClient.NativeMethods.NewDocument(sNewDocPath, 16, null, documentPath);
            if (odmaClient.ErrorCodes.ODMACL_Success != ret)
                return "";

            int directory_id = SheetSetProcessor.GetDirectoryIdFromPath(documentPath);
            StringBuilder sFolderODMAID = new StringBuilder(255);
            if (!odmaClient.NativeMethods.odmaGetFolderODMAID(directory_id, sFolderODMAID, 255))
                return "";
            StringBuilder sFolderPath = new StringBuilder(255);
            if (odmaClient.ErrorCodes.ODMACL_Success != odmaClient.NativeMethods.odmaFolderGetInfo(sFolderODMAID.ToString(), 0x12/*ODM_PW_MONIKER*/, sFolderPath, 255))
                return "";
            StringBuilder sFolderIdentifier = new StringBuilder(255);
            if (odmaClient.ErrorCodes.ODMACL_Success != odmaClient.NativeMethods.odmaFolderGetInfo(sFolderODMAID.ToString(), (int)odmaClient.ODMFUNCTIONODMGETINFO.ODM_PW_NAME, sFolderIdentifier, 255))
                return "";
            StringBuilder sSubFolderPath = sFolderPath.Append("\\").Append(sFolderIdentifier);

            odmaClient.NativeMethods.odmaDocumentSetInfo(sNewDocPath.ToString(), (int)odmaClient.ODMFUNCTIONODMGETINFO.ODM_PW_NAME, name);
            odmaClient.NativeMethods.odmaDocumentSetInfo(sNewDocPath.ToString(), 0x12/*ODM_PW_MONIKER*/, sSubFolderPath.ToString());
            if (leaveCheckedOut)//default is checkedin
                odmaClient.NativeMethods.odmaDocumentSetInfo(sNewDocPath.ToString(), (int)odmaClient.ODMFUNCTIONODMGETINFO.ODM_PW_MONIKER, "ODM_PW_CREATE_CHECKEDOUT=ON");
            StringBuilder sSavedFile = new StringBuilder(255);
            odmaClient.NativeMethods.odmaDocumentSaveAs(sNewDocPath.ToString(), sSavedFile, true, odmaClient.DocumentSaveAsType.UseExistingDocumentAllowOverwrite);
            return sSavedFile.ToString();
        }

        /// <summary>
        /// With useExisting, a document with the same file name is looked up and locked in the DMS
        /// folder mapped from the working directory. Otherwise the file is imported as a new,
        /// checked-out DMS document. No DMS path, or any exception, yields an empty list.
        /// </summary>
        public List<string> ImportSheetSet(string sheetSetWorkdirPath, bool leaveSheetsCheckedOut, bool useExisting)
        {
            try
            {
                string sSheetSetDmsPath = "";
                if (useExisting)
                {
                    //check if exist on dms
                    //Note: Write working directory what is suitable for most cases ( not checked out sheetsets and ones in your workdir)
                    //      we don't have ability to set working directory path for other cases. 
                    //      Thus our algorithm will open in case of value mismatch new dwg that is suitable,
                    //      because version attached belongs to another sheetset
                    int folderID = SheetSetProcessor.GetDirectoryIdFromPath(sheetSetWorkdirPath); 
                    // A folder ID of 0 means no folder was mapped, so no existing document is
                    // searched for.
                    if(0!=folderID)
                    {
                        StringBuilder sSheetSetDocID = new StringBuilder(255);
                        odmaClient.NativeMethods.odmaFindDocumentInFolder(folderID, System.IO.Path.GetFileName(sheetSetWorkdirPath), sSheetSetDocID);
                        if (odmaClient.ErrorCodes.ODMACL_Success == odmaClient.NativeMethods.odmaDocumentLock(sSheetSetDocID.ToString(), 0))
                            sSheetSetDmsPath = sSheetSetDocID.ToString();
                    }
                }
                
                bool bWasOpenBefore = true;
                // Records whether the database was already open in the manager. Only then is it
                // opened in the DMS and registered; otherwise its DMS document is closed after the
                // import.
                AcSmDatabase newDB = m_SSM.FindOpenDatabase(sheetSetWorkdirPath);
                if (null == newDB)
                {
                    newDB = m_SSM.OpenDatabase(sheetSetWorkdirPath, false);
                    bWasOpenBefore = false;
                }

                if (!useExisting)//import
                    sSheetSetDmsPath = ImportDocument(sheetSetWorkdirPath, System.IO.Path.GetFileNameWithoutExtension(sheetSetWorkdirPath), true);
                
                if (String.IsNullOrEmpty(sSheetSetDmsPath))
                    return new List<string>();

                AddWorkingDirAsResourcesLocation(newDB);
                StringBuilder sAttrValue = new StringBuilder(255);
                //folder id we can change, db id is necessary to recognize db as the same on cloase
                sAttrValue.Append("DOC_FOLDER_ODMAID");
                odmaClient.NativeMethods.odmaDocumentGetInfo(sSheetSetDmsPath, (int)odmaClient.ODMFUNCTIONODMGETINFO.ODM_PW_MONIKER, sAttrValue, 255);
                try
                {
                    newDB.LockDb(newDB);
                    SetProperty(newDB.GetSheetSet(), DmsPropertyFlags, "ODMAID", sAttrValue.ToString());
                }
                finally
                {
                    newDB.UnlockDb(newDB, true);
                }
                // The iterator is built with ImportSheetProcessor, and that processor's
                // ImportedOdmaids list becomes the return value.
                ImportSheetProcessor isp = new ImportSheetProcessor(this, sSheetSetDmsPath);
                SheetSetIterator iter = new SheetSetIterator(newDB, null, isp, null);
                //update path changed and open sheets
                if (bWasOpenBefore)
                {
                    StringBuilder opened_path = new StringBuilder(255);
                    odmaClient.DocumentOpenMode openMode= odmaClient.DocumentOpenMode.DOCUMENTOPEN_ReadOrWrite; 
                    // The set is opened read-or-write and silently. Only on success is a
                    // descriptor built, registered, path-corrected and title-block-updated, in the
                    // same order as OpenDatabase.
                    if (odmaClient.ErrorCodes.ODMACL_Success == odmaClient.NativeMethods.documentOpen(sSheetSetDmsPath, opened_path, 255, odmaClient.ODM_SILENT, ref openMode, odmaClient.DocumentType.DOCUMENTTYPE_Default))
                    {
                        SheetSetDBDescriptor newDescr = new SheetSetDBDescriptor(newDB, false, newDB.GetFileName().ToLower());
                        IntPtr id = GetNextSheetSetID();
                        odmaClient.NativeMethods.currentDocumentSetID(id, opened_path.ToString());
                        newDescr.dbDocumentID = id;
                        // The buffer is emptied and pre-filled again with the moniker attribute
                        // name before it is reused.
                        sAttrValue.Remove(0, sAttrValue.Length);
                        sAttrValue.Append("ODM_PW_MONIKER");
                        odmaClient.NativeMethods.documentGetInfo(newDescr.dbDocumentID, (int)odmaClient.ODMFUNCTIONODMGETINFO.ODM_PW_MONIKER, sAttrValue, 255);
                        newDescr.PWMoniker = sAttrValue.ToString();
                        RegisterDatabase(newDescr);
                        
                        this.CorrectDocumentPaths(newDB);
                        updateTBsInDatabase(newDB, TBUpdateType.UpdateDrawing);
                    }
                }
                else
                {
                        odmaClient.NativeMethods.odmaDocumentClose(sSheetSetDmsPath, true);// close by configuration
                }
                return isp.ImportedOdmaids;
            }
            catch
            {
                return new List<string>();
            }
        }
        #endregion

        #region sheet/subset/set update
        /// <summary>
        /// Builds an iterator with SheetsUpdateProcessor over a managed database found by name.
        /// Unknown names do nothing.
        /// </summary>
        public void UpdateDatabaseSheets(string sDatabaseName)
        {
            AcSmDatabase db = getDatabaseByName(sDatabaseName);
            if (null != db)
            {
                SheetsUpdateProcessor sup = new SheetsUpdateProcessor(this);
                SheetSetIterator iter = new SheetSetIterator(db, null, sup, null);
            }
        }
        #endregion

        #region Set update on close
        /// <summary>
        /// Takes the same monitor on the descriptor as DatabaseChanged, so the two saves cannot run
        /// at once. It saves only when IsLocked is true, and a failure is only logged.
        /// </summary>
        private void UpdateServerCopyThread(object obj)
        {
            SheetSetDBDescriptor descr = (SheetSetDBDescriptor)obj;
            if (null == descr)
                return;
            lock (descr)
            {
                if (descr.IsLocked)
                {
                    odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "SSM# Updating sheet set: " + descr.LogingName + " on server");
                    odmaClient.ErrorCodes ret = odmaClient.NativeMethods.documentSave(descr.dbDocumentID, 0, 1, 1);
                    if (odmaClient.ErrorCodes.ODMACL_Success != ret)
                    {
                        odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "SSM# Updating sheet set " + descr.LogingName + " failed, error " + ret);
                    }
                }
            }
        }

        /// <summary>
        /// Runs the save on a new thread, and Join blocks until it finishes, so the call returns
        /// only after the save attempt.
        /// </summary>
        public void UpdateServerCopy(string databaseName)
        {
            AcSmDatabase db = getDatabaseByName(databaseName);
            if (null != db)
            {
                string sDBID = db.GetObjectId().GetHandle();
                if (m_ManagedDatabases.Contains(sDBID))
                {
                    SheetSetDBDescriptor descr = m_ManagedDatabases[sDBID] as SheetSetDBDescriptor;
                    if (null != descr)
                    {
                        Thread th = new Thread(UpdateServerCopyThread);
                        th.Start(descr);
                        th.Join();
                    }
                }
            }
        }
        #endregion
        #region publish settings

        /// <summary>
        /// Null when the name matches no managed database or when the options object is not an
        /// AcSmPublishOptionsClass.
        /// </summary>
        private AcSmPublishOptionsClass getPublishOptions(string sDatabaseName)
        {
            AcSmDatabase db = getDatabaseByName(sDatabaseName);
            if (null == db)
                return null;
            return db.GetSheetSet().GetPublishOptions() as AcSmPublishOptionsClass;
        }

        /// <summary>
        /// A trailing backslash is added only when the stored directory is non-empty.
        /// </summary>
        public string getDefaultPublishDirectory(string sDatabaseName)
        {
            string sResult = "";
            AcSmPublishOptionsClass opt = getPublishOptions(sDatabaseName);
            if (null == opt)
                return sResult;
            AcSmFileReference val = opt.GetDefaultOutputdir() as AcSmFileReference;
            if (null != val)
            {
                sResult = val.GetFileName();
                if (!string.IsNullOrEmpty(sResult))
                    sResult += "\\";
            }
            return sResult;
        }

        /// <summary>
        /// Updates only an existing output directory reference, under the database lock. It returns
        /// false when the database, the options or that reference is missing.
        /// </summary>
        public bool setDefaultPublishDirectory(string sDatabaseName, string publishDirectory)
        {
            AcSmDatabase db = getDatabaseByName(sDatabaseName);
            if (null == db)
                return false;
            AcSmPublishOptionsClass opt = db.GetSheetSet().GetPublishOptions() as AcSmPublishOptionsClass;
            if (null == opt)
                return false;
            AcSmFileReference val = opt.GetDefaultOutputdir() as AcSmFileReference;
            if (null != val)
            {
                db.LockDb(db);
                val.SetFileName(publishDirectory);
                opt.SetDefaultOutputdir(val);
                db.UnlockDb(db, true);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Reports GetDwfType as the multi-sheet mode, or false when no options are found.
        /// </summary>
        public bool getMultiSheetPublishMode(string sDatabaseName)
        {
            AcSmPublishOptionsClass opt = getPublishOptions(sDatabaseName);
            if (null == opt)
                return false;
            return opt.GetDwfType();
        }

        /// <summary>
        /// Returns false when no publish options are found.
        /// </summary>
        public bool getPromptNameForPublish(string sDatabaseName)
        {
            AcSmPublishOptionsClass opt = getPublishOptions(sDatabaseName);
            if (null == opt)
                return false;
            return opt.GetPromptForName();
        }
        #endregion
    }
}
