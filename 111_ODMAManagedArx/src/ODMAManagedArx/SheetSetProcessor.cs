/*
 * Holds the ODMA helpers and processors that link sheet set content on local disk with the DMS.
 * SheetSetProcessor works out a DMS folder ID from the shape of a local path and finds the
 * document in that folder. It then opens the document, reads its location or refreshes its local
 * copy, and FetchRootObjects uses this to point the sheet set's page setup and block references at
 * the fetched files. The processor classes plug into a sheet set walk. SheetTbUpdater hands sheets
 * to the manager, ImportSheetProcessor registers unregistered sheets with the DMS, and
 * SheetsUpdateProcessor refreshes each sheet's local copy once.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using static ODMAManagedArx.odmaClient;
using System.IO;
using Interop.ACSMCOMPONENTS24_1Lib;

namespace ODMAManagedArx
{
    /// <summary>
    /// Passes only sheets of managed databases to the manager's updateTBsInSheet, using the update
    /// type fixed at construction, and returns that call's result.
    /// </summary>
    class SheetTbUpdater : IPersistProcessor
    {
        private SheetSetMgr m_mgr;
        private TBUpdateType m_type;
        public SheetTbUpdater(SheetSetMgr mgr, TBUpdateType type)
        {
            m_mgr = mgr;
            m_type = type;
        }
        #region IPersistProcessor Members

        public bool ProcessPersist(IAcSmPersist pPersist)
        {
           
            string sKey = (pPersist.GetDatabase() as IAcSmDatabase).GetObjectId().GetHandle();
            if (!m_mgr.m_ManagedDatabases.Contains(sKey))
            {
                return false;
            }

            IAcSmSheet pSheet = pPersist as IAcSmSheet;
            if(pSheet == null)
            {
                return false;
            }

            return m_mgr.updateTBsInSheet(pSheet, m_type);
        }

        #endregion
    }

    class SheetSetProcessor
    {
        /// <summary>
        /// Locks the database for the whole pass and points three kinds of root reference at local
        /// paths fetched from the DMS: the alternate page setups, each callout block and the
        /// default label block. A reference changes only when the fetch returns a non-empty path
        /// that differs exactly from the current one. Any exception ends the pass silently, and the
        /// finally block unlocks in every case.
        /// </summary>
        public static void FetchRootObjects(AcSmDatabase db)
        {
            try
            {
                db.LockDb(db);
                IAcSmFileReference pPgStp = (db.GetSheetSet() as IAcSmSheetSet).GetAltPageSetups();
                string sFilePath = FetchFileFromDMS(pPgStp.GetFileName(), db);
                if (sFilePath.Length > 0)
                {
                    if (sFilePath != pPgStp.GetFileName())
                    {
                        // The page setup reference is written back to the sheet set after its file
                        // name changes; callout blocks below are changed in place.
                        pPgStp.SetFileName(sFilePath);
                        (db.GetSheetSet() as IAcSmSheetSet).SetAltPageSetups(pPgStp);
                    }
                }

                IAcSmEnumAcDbBlockRecordReference pBlkEnum = (db.GetSheetSet() as IAcSmSheetSet).GetCalloutBlocks().GetEnumerator();
                AcSmAcDbBlockRecordReference pBlkRec = null;
                while ((pBlkRec = pBlkEnum.Next()) != null)
                {
                    sFilePath = FetchFileFromDMS(pBlkRec.GetFileName(), db);
                    if (sFilePath.Length > 0)
                    {
                        if (sFilePath != pBlkRec.GetFileName())
                        {
                            pBlkRec.SetFileName(sFilePath);
                        }
                    }
                }

                AcSmAcDbBlockRecordReference pLabelBlkRec = (db.GetSheetSet() as IAcSmSheetSet).GetDefLabelBlk();
                sFilePath = FetchFileFromDMS(pLabelBlkRec.GetFileName(), db);
                if (sFilePath.Length > 0)
                {
                    if (sFilePath != pLabelBlkRec.GetFileName())
                    {
                        pLabelBlkRec.SetFileName(sFilePath);
                        (db.GetSheetSet() as IAcSmSheetSet).SetDefLabelBlk(pLabelBlkRec);
                    }
                }
            }
            catch { }
            finally
            {
                db.UnlockDb(db, true);
            }
        }
        /// <summary>
        /// Folder directory names come in two forms: "dms" plus five digits, or "d" plus seven
        /// digits. Version subfolders start with "ver".
        /// </summary>
        const string DMS_FOLDERLONG_PREFIX = "d";
        const int DMS_FOLDERLONG_NUMBER_LEN = 7;
        const string DMS_FOLDER_PREFIX = "dms";
        const int DMS_FOLDER_NUMBER_LEN = 5;
        const string DMS_VERSION_PREFIX = "ver";
        private static bool IsVersionDir(string sDirectoryName)
        {
            return sDirectoryName.StartsWith(DMS_VERSION_PREFIX);
        }
        
        /// <summary>
        /// Returns the folder number from a directory name, or 0 when the name fits neither form.
        /// For example, "dms00042" gives 42 and "d0001234" gives 1234. "documents" starts with "d",
        /// but "ocument" fails to parse and gives 0. The "dms" test comes first because such names
        /// also start with "d". A name shorter than its prefix plus digits makes Substring throw,
        /// and the caller turns that into 0.
        /// </summary>
        private static int GetFolderID(string sDirectoryName)
        {
            string sFolderId = "";
            if (sDirectoryName.StartsWith(DMS_FOLDER_PREFIX))
            {
                sFolderId = sDirectoryName.Substring(DMS_FOLDER_PREFIX.Length, DMS_FOLDER_NUMBER_LEN);
            }
            else if(sDirectoryName.StartsWith(DMS_FOLDERLONG_PREFIX))
            {
                sFolderId = sDirectoryName.Substring(DMS_FOLDERLONG_PREFIX.Length, DMS_FOLDERLONG_NUMBER_LEN);
            }

            if(sFolderId.Length == 0)
            {
                return 0;
            }

            int iFolderId = 0;
            if(int.TryParse(sFolderId, out iFolderId))
            {
                return iFolderId;
            }

            return 0;
        }

        //extract folder ID from a well know dms folder path.
        internal static int GetDirectoryIdFromPath(string sPath)
        {
            if(sPath == null)
            {
                return 0;
            }
            
            // Lower-casing makes the prefix tests case-insensitive, so DMS00042 matches too.
            sPath = sPath.ToLower();
            int iFolderId = 0;
            try
            {
                DirectoryInfo dirInfo = new DirectoryInfo(Path.GetDirectoryName(sPath));
                iFolderId = GetFolderID(dirInfo.Name);
                // A file inside a version folder, e.g. ...\dms00042\ver3\plan.dwg, takes its ID
                // from the parent folder and gets 42.
                if (iFolderId == 0 && IsVersionDir(dirInfo.Name))
                {
                    iFolderId = GetFolderID(Directory.GetParent(dirInfo.FullName).Name);
                }
            }
            catch { return 0; }
            return iFolderId;
        }

        /// <summary>
        /// Returns the local path of a DMS copy opened read-only and silently. It returns an empty
        /// string when the path yields no folder ID, the document is not in that folder, or the
        /// open fails. On success the opened document is added to the given database through the
        /// manager singleton.
        /// </summary>
        public static string FetchFileFromDMS(string sFilePath, AcSmDatabase db)
        {
            int iFolderId = GetDirectoryIdFromPath(sFilePath);
            if(iFolderId == 0)
            {
                return "";
            }

            StringBuilder sDocID = new StringBuilder(255);
            // A zero result from the folder lookup means not found; otherwise sDocID holds the
            // document ID.
            if (NativeMethods.odmaFindDocumentInFolder(iFolderId, Path.GetFileName(sFilePath), sDocID) == 0)
            {
                return "";
            }
            StringBuilder sReturnPath = new StringBuilder(255);
            DocumentOpenMode dMode = DocumentOpenMode.DOCUMENTOPEN_ReadOnly;
            // Each exit after this Push has exactly one matching Pop. On the success path the Pop
            // comes after the document is added to the database.
            NativeMethods.PushCurrentDocument();
            if (NativeMethods.documentOpen(sDocID.ToString(), sReturnPath, 255, ODM_SILENT, ref dMode, DocumentType.DOCUMENTTYPE_Default) == ErrorCodes.ODMACL_Success)
            {
                SheetSetMgr.Instance.AddCurrentDocumentToDatabase(db, sReturnPath.ToString());
                NativeMethods.PopCurrentDocument();
                return sReturnPath.ToString();
            }
            NativeMethods.PopCurrentDocument();
            return "";
        }

        /// <summary>
        /// Finds the document the same way and returns its DMS-defined moniker, or an empty string
        /// when any step misses.
        /// </summary>
        public static string GetFileDMSLocation(string sFilePath)
        {
            int iFolderId = GetDirectoryIdFromPath(sFilePath);
            if (iFolderId == 0)
            {
                return "";
            }

            StringBuilder sDocID = new StringBuilder(255);
            if (NativeMethods.odmaFindDocumentInFolder(iFolderId, Path.GetFileName(sFilePath), sDocID) == 0)
            {
                return "";
            }

            StringBuilder sMoniker = new StringBuilder(255);
            // The buffer carries in the name of the DMS-defined item to query. On success its
            // content is returned as the location.
            sMoniker.Append("ODM_PW_MONIKER");
            if (odmaClient.NativeMethods.odmaDocumentGetInfo(sDocID.ToString(), odmaClient.ODM_DMS_DEFINED, sMoniker, 255) == odmaClient.ErrorCodes.ODMACL_Success)
            {
                return sMoniker.ToString();
            }
            return "";
        }

        /// <summary>
        /// Refreshes the local copy of the DMS document behind a path. It returns true only when
        /// the path is non-empty, yields a folder ID, the document is found and the update
        /// succeeds. The local path the update returns is not used.
        /// </summary>
        public static bool FetchFileFromDMS(string sFilePath)
        {
            if(string.IsNullOrEmpty(sFilePath))
            {
                return false;
            }
            int iFolderId = GetDirectoryIdFromPath(sFilePath);
            if (iFolderId == 0)
            {
                return false;
            }

            StringBuilder sDocID = new StringBuilder(255);
            if(odmaClient.NativeMethods.odmaFindDocumentInFolder(iFolderId, Path.GetFileName(sFilePath), sDocID) == 0)
            {            
                return false;
            }

            StringBuilder sLocalPath = new StringBuilder(255);
            if(odmaClient.NativeMethods.DocumentUpdateLocalCopy(sDocID.ToString(), sLocalPath, true)!=odmaClient.ErrorCodes.ODMACL_Success)
            {
                return false;
            }

            return true;
        }
    }

    /// <summary>
    /// Registers sheets that have no SheetID value with the DMS. It finds or imports the layout
    /// file as a document, attaches it to the sheet set document under a new sheet ID, and stores
    /// that ID and the DMS location as sheet properties.
    /// </summary>
    class ImportSheetProcessor : IPersistProcessor
    {
        private SheetSetMgr m_mgr;

        private string m_sheetSetOdmaid;

        /// <summary>
        /// Maps each layout file path to its document ID, so sheets that share one file are looked
        /// up or imported only once. Paths that resolved to an empty ID are cached as well.
        /// </summary>
        private Dictionary<string, string> m_importedPathToOdmaid;

        public ImportSheetProcessor(SheetSetMgr mgr, string sheetSetOdmaid)
        {
            m_mgr = mgr;
            m_sheetSetOdmaid = sheetSetOdmaid;
            m_importedPathToOdmaid = new Dictionary<string, string>();
        }
        #region IPersistProcessor Members

        public bool ProcessPersist(IAcSmPersist pPersist)
        {
            string sKey = (pPersist.GetDatabase() as IAcSmDatabase).GetObjectId().GetHandle();
            
            IAcSmSheet sheet = pPersist as IAcSmSheet;
            if (sheet == null)
            {
                return false;
            }

            AcSmCustomPropertyValue pOdmaIdProperty = sheet.GetCustomPropertyBag().GetProperty("SheetID");
            // A sheet counts as registered only when SheetID exists and has a value; a property
            // that exists with a null value is still processed.
            if (pOdmaIdProperty != null && pOdmaIdProperty.GetValue() != null)
            {
                return false;
            }
            string sXrefPath = ((IAcSmAcDbLayoutReference)sheet.GetLayout()).GetFileName();

            string sDocOdmaId = "";

            if (m_importedPathToOdmaid.ContainsKey(sXrefPath))
            {
                sDocOdmaId = m_importedPathToOdmaid[sXrefPath];
            }
            else
            {
                int iFolderId = SheetSetProcessor.GetDirectoryIdFromPath(sXrefPath);
                StringBuilder sDocID = new StringBuilder(255);
                if (iFolderId != 0)
                {
                    NativeMethods.odmaFindDocumentInFolder(iFolderId, Path.GetFileName(sXrefPath), sDocID);
                }
                // If the path has no folder ID or the folder search finds nothing, the file is
                // imported and the returned ID is used instead.
                sDocOdmaId = (sDocID.Length == 0) ? m_mgr.ImportDocument(sXrefPath, Path.GetFileName(sXrefPath), true) : sDocID.ToString();
                m_importedPathToOdmaid.Add(sXrefPath, sDocOdmaId);
            }


            if (string.IsNullOrEmpty(sDocOdmaId))
            {
                return false;
            }

            AcSmDatabase acSmSheetDb = sheet.GetDatabase();
            bool bCannotLockOrUnlockDb = false;
            try
            {
                acSmSheetDb.LockDb(acSmSheetDb);
                // Set only once LockDb returns, so the finally block unlocks only a database this
                // call locked.
                bCannotLockOrUnlockDb = true;
                // The new ID is taken while the database is locked, and only then is the reference
                // attached and the SheetID property stored.
                ulong ulnewOdmaid = m_mgr.GetNewSheetID(acSmSheetDb);

                //attach the sheet reference to sheetset file.
                NativeMethods.odmaDocumentReferenceAttach(m_sheetSetOdmaid, sDocOdmaId, ulnewOdmaid, OdmaReferenceType.REFERENCETYPE_Sheet, 0, 0);

                string sDMSLocation = SheetSetProcessor.GetFileDMSLocation(sXrefPath);
                m_mgr.SetProperty(sheet, PropertyFlags.kPropertyViewable, "Dms Location", sDMSLocation);
                m_mgr.SetProperty(sheet, PropertyFlags.kPropertyViewable, "SheetID", ulnewOdmaid.ToString());
            }
            catch (Exception exp)
            {
                NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_ERROR, "ImportSheetProcessor exception:" + exp.Message);
            }
            finally
            {
                if (bCannotLockOrUnlockDb)
                {
                    acSmSheetDb.UnlockDb(acSmSheetDb, true);
                }
            }

            return false;
        }

        #endregion

        /// <summary>
        /// Returns a new list of the cached document IDs, one per distinct layout path seen, so
        /// callers cannot change the cache through it.
        /// </summary>
        public List<string> ImportedOdmaids
        {
            get { return new List<string>(m_importedPathToOdmaid.Values); }
        }
    }

    /// <summary>
    /// Forces a DMS refresh of each sheet's local copy, at most once per sheet ODMA ID across the
    /// whole walk. Sheets without an ID are skipped, and failures are only logged.
    /// </summary>
    class SheetsUpdateProcessor : IPersistProcessor
    {
        private SheetSetMgr m_mgr;
        private Dictionary<string, string> m_UpdatedSheets;
        public SheetsUpdateProcessor(SheetSetMgr mgr)
        {
            m_mgr = mgr;
            m_UpdatedSheets = new Dictionary<string, string>();
        }
        #region IPersistProcessor Members

        public bool ProcessPersist(IAcSmPersist pPersist)
        {
            IAcSmSheet sheet = pPersist as IAcSmSheet;
            if (sheet == null) return false;

            string sSheetOdmaId = m_mgr.GetSheetODMAID(sheet);
            if (string.IsNullOrEmpty(sSheetOdmaId))
            {
                return false;
            }
            if (m_UpdatedSheets.ContainsKey(sSheetOdmaId))
            {
                return false;
            }
            // The ID is recorded before the update, so a sheet whose update failed is not tried
            // again later in the same walk.
            m_UpdatedSheets.Add(sSheetOdmaId, sSheetOdmaId);
            //force update sheet on DMS. Should yield updated metadata values.

            StringBuilder sLocalPath = new StringBuilder(255);
            if (NativeMethods.DocumentUpdateLocalCopy(sSheetOdmaId, sLocalPath, true) != ErrorCodes.ODMACL_Success)
            {
                NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_ERROR, "Failed to update the sheet:" + sSheetOdmaId);
            }

            return false;
        }

        #endregion

    }
}
