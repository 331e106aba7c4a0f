/*
 * Sets where new sheets go for each subset of a managed sheet set. A subset with an ODMAID
 * property gets the DMS folder's full path as its new sheet location, and that folder is created
 * locally if missing. A subset without one, whose new sheet location equals the sheet set file's
 * own folder, gets a "Dms Location" property taken from the set's moniker. Both changes run under
 * a database lock, and the method returns false on every path.
 */
using Interop.ACSMCOMPONENTS24_1Lib;
using System;
using System.Linq;
using System.Text;
using System.IO;

namespace ODMAManagedArx
{
    class SubSetPathChanger : IPersistProcessor
    {
        private SheetSetMgr m_mgr;
        
        public SubSetPathChanger(SheetSetMgr mgr)
        {
            m_mgr = mgr;
        }

        public bool ProcessPersist(IAcSmPersist pPersist)
        {
            string sKey = (pPersist.GetDatabase() as IAcSmDatabase).GetObjectId().GetHandle();
            if (!m_mgr.m_ManagedDatabases.Contains(sKey))
            {
                return false;
            }

            IAcSmSubset subset = pPersist as IAcSmSubset;
            if (subset == null)
            {
                return false;
            }

            AcSmCustomPropertyValue pOdmaIdProperty = subset.GetCustomPropertyBag().GetProperty("ODMAID");
            if (pOdmaIdProperty != null)
            {
                StringBuilder sMoniker = new StringBuilder(255);
                // The buffer names the DMS-defined item to query; on success it holds the folder's
                // full path.
                sMoniker.Append("ODM_PW_FULLPATH");
                if (odmaClient.NativeMethods.odmaFolderGetInfo(pOdmaIdProperty.GetValue() as string, odmaClient.ODM_DMS_DEFINED, sMoniker, 255) == odmaClient.ErrorCodes.ODMACL_Success)
                {
                    // The local folder is created before the path is stored, so the subset always
                    // points at a folder that exists on disk.
                    if (!Directory.Exists(sMoniker.ToString()))
                    {
                        Directory.CreateDirectory(sMoniker.ToString());
                    }
                    bool bCannotLockOrUnlockDb = false;
                    try
                    {
                        subset.GetDatabase().LockDb(subset.GetDatabase());
                        // Set only after LockDb returns, so the unlock below runs only for a lock
                        // this call took.
                        bCannotLockOrUnlockDb = true;
                        IAcSmFileReference pPath = new AcSmFileReferenceClass();

                        // The file reference is bound to the subset's database before its path is
                        // set and it becomes the new sheet location.
                        pPath.InitNew(subset.GetDatabase());
                        pPath.SetFileName(sMoniker.ToString());

                        subset.SetNewSheetLocation(pPath);
                    }
                    catch 
                    { }
                    finally
                    {
                        if (bCannotLockOrUnlockDb)
                        {
                            subset.GetDatabase().UnlockDb(subset.GetDatabase(), true);
                        }
                    }
                }
            }
            else if(Path.GetDirectoryName(pPersist.GetDatabase().GetFileName()).ToLower() == subset.GetNewSheetLocation().GetFileName().ToLower())
            {
                string sDMSMoniker = (m_mgr.m_ManagedDatabases[sKey] as SheetSetDBDescriptor).PWMoniker;
                // Drops the last backslash segment of the moniker, e.g. X\Y\a.dst becomes X\Y. A
                // moniker with no backslash makes Substring throw here, before the lock is taken.
                string sPath = sDMSMoniker.Substring(0, sDMSMoniker.LastIndexOf('\\'));
                bool bCannotLockOrUnlockDb = false;
                try
                {
                    subset.GetDatabase().LockDb(subset.GetDatabase());
                    bCannotLockOrUnlockDb = true;
                    // The location is stored as a viewable property while the database is locked.
                    m_mgr.SetProperty(subset, PropertyFlags.kPropertyViewable, "Dms Location", sPath);
                }
                catch 
                { }
                finally
                {
                    if (bCannotLockOrUnlockDb)
                    {
                        subset.GetDatabase().UnlockDb(subset.GetDatabase(), true);
                    }
                }
            }
            return false;
        }
    }
}
