/*
 * Points each sheet's layout file at the path the DMS reports for it. It acts only on sheets in
 * databases the manager tracks that carry a SheetID property. It opens the sheet's reference
 * through the ODMA client, and if the DMS hands back a different path, it writes the DMS full path
 * into the layout under a database lock. It fits the processor interface that SheetSetIterator
 * calls, and it returns false on every path.
 */
using Interop.ACSMCOMPONENTS24_1Lib;
using System;
using System.Linq;
using System.Text;
using System.IO;

namespace ODMAManagedArx
{
    class SheetPathChanger : IPersistProcessor
    {
        private SheetSetMgr m_mgr;

        public SheetPathChanger(SheetSetMgr mgr)
        {
            m_mgr = mgr;
        }

        public bool ProcessPersist(IAcSmPersist pPersist)
        {
            // The database handle is the key into the manager's table of managed databases. Its
            // descriptor supplies the DMS document ID used by every ODMA call below.
            string sKey = (pPersist.GetDatabase() as IAcSmDatabase).GetObjectId().GetHandle();
            if (!m_mgr.m_ManagedDatabases.Contains(sKey))
            {
                return false;
            }
            IntPtr lDocumentID = (m_mgr.m_ManagedDatabases[sKey] as SheetSetDBDescriptor).dbDocumentID;

            IAcSmSheet sheet = pPersist as IAcSmSheet;
            if (sheet == null)
            {
                return false;
            }

            AcSmCustomPropertyValue pOdmaIdProperty = sheet.GetCustomPropertyBag().GetProperty("SheetID");
            if (pOdmaIdProperty != null)
            {
                string sXrefPath = sheet.GetLayout().GetFileName();
                
                //Before opening the file, have to check if the file is in read-only mode.
                if (File.Exists(sXrefPath))
                {
                    // Read-only is cleared on an existing layout file before the DMS open, and all
                    // its other attributes are kept.
                    FileAttributes attribute = File.GetAttributes(sXrefPath);
                    if ((FileAttributes.ReadOnly & attribute) == FileAttributes.ReadOnly)
                    {
                        attribute = attribute & ~FileAttributes.ReadOnly;
                        File.SetAttributes(sXrefPath, attribute);  
                    }
                }
            
                // The SheetID value must be a decimal that fits in a ulong, e.g. "42" becomes 42.
                // Anything else makes Parse throw out of this method.
                ulong ulSheetOdmaId = ulong.Parse(pOdmaIdProperty.GetValue().ToString());
                StringBuilder sDocPath = new StringBuilder(255);

                // A zero result counts as success, and sDocPath then holds the DMS path, at most
                // 255 characters.
                if(odmaClient.NativeMethods.documentReferenceOpen(lDocumentID, sXrefPath, sDocPath, sDocPath.Capacity,
                                                               ulSheetOdmaId, IntPtr.Zero, 0,
                                                               odmaClient.OdmaReferenceType.REFERENCETYPE_Sheet, false, true, false, false) == 0)
                {
                    // The paths are compared case-insensitively, so C:\A\S.dwg and c:\a\s.dwg
                    // count as the same and nothing is rewritten.
                    if (sXrefPath.ToLower() != sDocPath.ToString().ToLower())
                    {
                        bool bCannotLockOrUnlockDb = false;
                        try
                        {
                            StringBuilder sNewPath = new StringBuilder(255);
                            if (odmaClient.NativeMethods.documentReferenceGetFullPath(lDocumentID, ulSheetOdmaId, sXrefPath, sNewPath, sNewPath.Capacity) == 0)
                            {
                                sheet.GetDatabase().LockDb(sheet.GetDatabase());
                                // Set only after LockDb returns, so the finally block unlocks only
                                // a database this method locked.
                                bCannotLockOrUnlockDb = true;
                                sheet.GetLayout().SetFileName(sNewPath.ToString());
                            }
                        }
                        catch 
                        { }
                        finally
                        {
                            if (bCannotLockOrUnlockDb)
                            {
                                sheet.GetDatabase().UnlockDb(sheet.GetDatabase(), true);
                            }
                        }
                    }
                }
            }
            return false;
        }
    }
}
