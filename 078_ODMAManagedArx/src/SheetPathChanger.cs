using System;
using System.Linq;
using System.Text;
using System.Runtime.InteropServices;
using Interop.ACSMCOMPONENTS19Lib;

namespace ODMAManagedArx
{
    /// <summary>
    /// This class handles the actual changing of the file path of one sheet.
    /// This is done by checking ODMA if a sheet has changed and then updating from the location given.
    /// </summary>
    internal class SheetPathChanger : IPersistProcessor
    {
        private SheetSetMgr m_mgr = null;//parent manager

        public SheetPathChanger(SheetSetMgr mgr)
        {
            m_mgr = mgr;
        }

        /// <summary>
        /// Change the path of the sheet if it found the use the SheetID value from the custom properties to see if the given sheet has changed.
        /// It does this by fetching the filename from the document and if there is a difference it will change it.
        /// Pretty standard handling of potentialy locked databases (basically attempt to lock if it isn't changed).
        /// </summary>
        /// <param name="pPersist">The persist item to process.</param>
        /// <returns>False, the actual registration for this sheet will deregistered the hook (see SheetSetMgr.DatabaseChanged)</returns>
        public bool ProcessPersist(IAcSmPersist pPersist)
        {
            IAcSmDatabase db = pPersist.GetDatabase();
            //bail immediately if the database isn't managed
            string DbID = db.GetObjectId().GetHandle();
            if (m_mgr.m_ManagedDatabases.Contains(DbID) == false)
            {
                return false; //don't care about unmanaged databases
            }
            IntPtr docID = (m_mgr.m_ManagedDatabases[DbID] as SheetSetDBDescriptor).dbDocumentID;

            IAcSmSheet pSheet = pPersist as IAcSmSheet;
            if (pSheet == null)
            {
                return false;
            }

            //get the id to get the most recent document from
            AcSmCustomPropertyValue pProp = pSheet.GetCustomPropertyBag().GetProperty("SheetID");
            if (pProp != null)
            {
                string sOldDebug = pSheet.GetLayout().GetFileName();
                if (System.IO.File.Exists(sOldDebug) == true)
                {
                    System.IO.FileAttributes attrib = System.IO.File.GetAttributes(sOldDebug);
                    if ((attrib & System.IO.FileAttributes.ReadOnly) == System.IO.FileAttributes.ReadOnly)
                    {
                        //make sure the file is read-write
                        attrib &= ~System.IO.FileAttributes.ReadOnly;
                        System.IO.File.SetAttributes(sOldDebug, attrib);
                    }
                }
                ulong sheetID = ulong.Parse(pProp.GetValue().ToString());
                System.Text.StringBuilder sb = new System.Text.StringBuilder(255);
                if (odmaClient.documentReferenceOpen(docID, sOldDebug, sb, sb.Capacity, sheetID, IntPtr.Zero, 0, odmaClient.OdmaReferenceType.REFERENCETYPE_Sheet, false, true, false, false) == 0)
                {
                    if (sOldDebug.ToLower() != sb.ToString().ToLower())
                    {
                        //update the sheets
                        bool bWasLocked = false;
                        try
                        {
                            //get the filename.
                            System.Text.StringBuilder sNew = new System.Text.StringBuilder(255);
                            if (odmaClient.documentReferenceGetFullPath(docID, sheetID, sOldDebug, sNew, sNew.Capacity) == 0)
                            {
                                //Lock the db to be able to update, Unable to lock the db is fatal.
                                pSheet.GetDatabase().LockDb(pSheet.GetDatabase());
                                bWasLocked = true;
                                pSheet.GetLayout().SetFileName(sNew.ToString());
                            }
                        }
                        catch
                        {
                        }
                        finally
                        {
                            if (bWasLocked == true)
                            {
                                pSheet.GetDatabase().UnlockDb(pSheet.GetDatabase(), true);
                            }
                        }
                    }
                }
            }
            return false;
        }
    }

    class SubSetPathChanger : IPersistProcessor
    {
        private SheetSetMgr m_mgr = null;//parent manager

        public SubSetPathChanger(SheetSetMgr mgr)
        {
            m_mgr = mgr;
        }

        /// <summary>
        /// Change the path of the sheet set if it found using the ODMAID value from the custom properties to see if the given sheet set has changed.
        /// It does this by fetching the full path of the folder and if there is a difference it will change it.
        /// Pretty standard handling of potentialy locked databases (basically attempt to lock if it isn't changed).
        /// </summary>
        /// <param name="pPersist">The persist item to process.</param>
        /// <returns>False, the actual registration for this sheet will deregistered the hook (see SheetSetMgr.DatabaseChanged)</returns>
        public bool ProcessPersist(IAcSmPersist pPersist)
        {
            //bail immediately if the database isn't managed
            string DbID = pPersist.GetDatabase().GetObjectId().GetHandle();
            if (m_mgr.m_ManagedDatabases.Contains(DbID) == false)
            {
                return false; //don't care about unmanaged databases
            }

            IAcSmSubset pSubset = pPersist as IAcSmSubset;
            if (pSubset == null)
            {
                return false;
            }

            //get the id to get the most recent document from
            AcSmCustomPropertyValue pProp = pSubset.GetCustomPropertyBag().GetProperty("ODMAID");
            if (pProp != null)
            {
                //Create the path for the subset
                System.Text.StringBuilder sLocal = new System.Text.StringBuilder(255);
                //Add the name of the property that should be returned
                sLocal.Append("ODM_PW_FULLPATH");
                if (odmaClient.odmaFolderGetInfo(pProp.GetValue() as string, 5, sLocal, 255) == 0)
                {
                    if (System.IO.Directory.Exists(sLocal.ToString()) == false)
                    {
                        System.IO.Directory.CreateDirectory(sLocal.ToString());
                    }
                    bool bWasLocked = false;
                    try
                    {
                        //Lock the db to be able to update, Unable to lock the db is fatal.
                        pSubset.GetDatabase().LockDb(pSubset.GetDatabase());
                        bWasLocked = true;
                        //Create a new fileref object for the new location for the subset
                        AcSmFileReference Filename = new AcSmFileReferenceClass();
                        Filename.InitNew(pSubset.GetDatabase());
                        //Set the filename to the local path.
                        Filename.SetFileName(sLocal.ToString());
                        //Set the location of the subset to the local path.
                        pSubset.SetNewSheetLocation(Filename);
                    }
                    catch
                    {
                    }
                    finally
                    {
                        if (bWasLocked == true)
                        {
                            pSubset.GetDatabase().UnlockDb(pSubset.GetDatabase(), true);
                        }
                    }
                }
            }
            else
            {
                //If the project tag is not present it could potentially mean that we have switched projects and the SubSet that is in the previous project gets the property.
                //In this case we will clean up the tag so that the SubSet does not get detected next time a checkout happens.
                string localSheetSetDir = System.IO.Path.GetDirectoryName(pPersist.GetDatabase().GetFileName()).ToLower();
                string newSheetSubsetDir = pSubset.GetNewSheetLocation().GetFileName().ToLower();
                if (localSheetSetDir == newSheetSubsetDir)
                {
                    //SubSet for the previous Project
                    string sPathToCheck = (m_mgr.m_ManagedDatabases[DbID] as SheetSetDBDescriptor).PWMoniker; ;
                    //Get the directory of the previous Project (might not exist, but the process will not fail)
                    string prevProjectMoniker = sPathToCheck.Substring(0, sPathToCheck.LastIndexOf('\\'));
                    //Flag to check whether the database is locked or not, to update it accordingly
                    bool bWasLocked = false;
                    try
                    {
                        //Lock the db to be able to update, Unable to lock the db is fatal.
                        pSubset.GetDatabase().LockDb(pSubset.GetDatabase());
                        bWasLocked = true;
                        //Update the cookie with the value of the prevProjectMoniker, this will give the expected behaviour when the sheets are checked out again.
                        m_mgr.SetProperty(pSubset, PropertyFlags.DSPROPFLAG_CUSTOM, "Dms Location", prevProjectMoniker);
                    }
                    catch
                    {
                    }
                    finally
                    {
                        if (bWasLocked == true)
                        {
                            pSubset.GetDatabase().UnlockDb(pSubset.GetDatabase(), true);
                        }
                    }
                }
            }
            return false;
        }
    }

}
