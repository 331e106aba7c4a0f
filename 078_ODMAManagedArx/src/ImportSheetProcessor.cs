/*
 * Gives ODMA references to sheets that lack one, one sheet per ProcessPersist call. A sheet whose
 * SheetID custom property already has a value is skipped. Otherwise its layout file is mapped to
 * an ODMA ID, taken from a per-instance cache, found in the DMS folder named by its path, or
 * imported. With the database locked, a new sheet ID is attached as a reference from the sheet
 * set's document to that file, and the DMS location and SheetID are written back to the sheet.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Interop.ACSMCOMPONENTS19Lib;

namespace ODMAManagedArx
{
    /// <summary>
    /// This class handles the iteration all the sheets and adding them to ODMA if it doesn't have an ID yet.
    /// </summary>
    class ImportSheetProcessor : IPersistProcessor
    {
        private SheetSetMgr m_mgr = null;
        /// <summary>
        /// ODMA ID of the sheet set document; every sheet reference attached here hangs from it.
        /// </summary>
        private string m_sheetSetOdmaid = string.Empty;
        //dictionary to avoid importing the same sheet more than once from different layouts
        private Dictionary<string, string> m_importedPathToOdmaid = null;

        public ImportSheetProcessor(SheetSetMgr mgr, string sheetSetOdmaid)
        {
            m_mgr = mgr;
            m_sheetSetOdmaid = sheetSetOdmaid;

            // The cache is keyed by the exact layout path string, so paths that differ only in
            // case get separate entries.
            m_importedPathToOdmaid = new Dictionary<string, string>();
        }

        public bool ProcessPersist(IAcSmPersist pPersist)
        {
            AcSmDatabase Db = pPersist.GetDatabase();
            string DbID = pPersist.GetDatabase().GetObjectId().GetHandle();

            IAcSmSheet pSheet = pPersist as IAcSmSheet;
            if (pSheet == null)
            {
                return false;
            }
            // A set SheetID marks a sheet as already imported, and the same property is written at
            // the end, so a second pass skips the sheet.
            AcSmCustomPropertyValue pProp = pSheet.GetCustomPropertyBag().GetProperty("SheetID");
            if (pProp != null && pProp.GetValue() != null)
            {
                return false;
            }

            string sLocal = pSheet.GetLayout().GetFileName();
            string odmaid = "";
            if (m_importedPathToOdmaid.ContainsKey(sLocal))
            {
                odmaid = m_importedPathToOdmaid[sLocal];
            }
            else
            {
                //Try to see if the local path is on DMS
                int iFolderId = SheetSetProcessor.GetDirectoryIdFromPath(sLocal);
                System.Text.StringBuilder sbOdmaID = new System.Text.StringBuilder(255);
                // Zero means the path's folder names carry no DMS folder number, so no lookup is
                // made, the buffer stays empty and the file is imported.
                if (iFolderId != 0)
                {
                    odmaClient.odmaFindDocumentInFolder(iFolderId, System.IO.Path.GetFileName(sLocal), sbOdmaID);
                }
                odmaid = sbOdmaID.Length == 0 ? m_mgr.ImportDocument(sLocal, System.IO.Path.GetFileName(sLocal), true) : sbOdmaID.ToString();
                // The result is cached even when it is empty, so later layouts in the same file
                // reuse it without another import.
                m_importedPathToOdmaid.Add(sLocal, odmaid);
            }
            bool bWasLocked = false;
            if (String.IsNullOrEmpty(odmaid) == false)
            {
                try
                {
                    //Lock the db to be able to update, Unable to lock the db is fatal.
                    Db.LockDb(Db);
                    // This is set only after LockDb returns, so the finally block unlocks only a
                    // database that this call locked.
                    bWasLocked = true;
                    ulong newid = m_mgr.GetNewSheetID(Db);
                    odmaClient.odmaDocumentReferenceAttach(m_sheetSetOdmaid, odmaid, newid, odmaClient.OdmaReferenceType.REFERENCETYPE_Sheet, 0, 0);
                    string sDmsLocation = SheetSetProcessor.GetFileDMSLocation(sLocal);
                    m_mgr.SetProperty(pSheet, PropertyFlags.DSPROPFLAG_CUSTOM, "Dms Location", sDmsLocation);
                    m_mgr.SetProperty(pSheet, PropertyFlags.DSPROPFLAG_CUSTOM, "SheetID", newid.ToString());
                }
                catch (Exception ex)
                {
                    odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_ERROR, "ImportSheetProcessor exception:" + ex.Message);
                }
                finally
                {
                    if (bWasLocked == true)
                    {
                        Db.UnlockDb(Db, true);
                    }
                }
            }
            return false;
        }

        public List<string> ImportedOdmaids
        {
            get
            {
                // Returns a new list on each call; it holds duplicate values when several paths
                // map to the same ID.
                return new List<string>(m_importedPathToOdmaid.Values);
            }
        }
    }
}
