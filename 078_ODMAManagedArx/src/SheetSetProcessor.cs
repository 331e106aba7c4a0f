/*
 * Maps local file paths onto DMS folders and uses the ODMA client to find, fetch and describe
 * documents in them. A folder number is read from the file's directory name, or from its parent's
 * name when the directory is a version folder; that number plus the file name locates an ODMA
 * document ID. FetchFileFromDMS opens the document read-only and returns its local path, and
 * GetFileDMSLocation returns its moniker. FetchRootObjects repoints the sheet set's root file
 * references at the fetched copies.
 */
using System;
using System.Linq;
using System.Text;
using System.IO;
using Interop.ACSMCOMPONENTS19Lib;
using Autodesk.AutoCAD.EditorInput;

namespace ODMAManagedArx
{
    class SheetSetProcessor
    {
        /// <summary>
        /// These are the directory name prefixes and digit counts read by GetFolderID; "dms" is
        /// tested first because every "dms" name also starts with "d".
        /// </summary>
        private const string DMS_FOLDERLONG_PREFIX = "d";
        private const int DMS_FOLDERLONG_NUMBER_LEN = 7;
        private const string DMS_FOLDER_PREFIX = "dms";
        private const int DMS_FOLDER_NUMBER_LEN = 5;
        private const string DMS_VERSION_PREFIX = "ver";

        public static void FetchRootObjects(AcSmDatabase db)
        {
            try
            {
                // Editing the sheet set's file references needs the lock, and the finally block
                // releases it on every exit.
                db.LockDb(db);
                IAcSmFileReference altPageSetup = db.GetSheetSet().GetAltPageSetups();
                string newFile = FetchFileFromDMS(altPageSetup.GetFileName(), db);
                // An empty result means the file was not found or not opened in the DMS, so the
                // reference keeps its old path.
                if (newFile.Length > 0 && newFile != altPageSetup.GetFileName())
                {
                    altPageSetup.SetFileName(newFile);
                    db.GetSheetSet().SetAltPageSetups(altPageSetup);
                }
                IAcSmCalloutBlocks calloutBlocks = db.GetSheetSet().GetCalloutBlocks();
                IAcSmEnumAcDbBlockRecordReference calloutIt = calloutBlocks.GetEnumerator();
                AcSmAcDbBlockRecordReference blockRef = null;
                while ((blockRef = calloutIt.Next()) != null)
                {
                    newFile = FetchFileFromDMS(blockRef.GetFileName(), db);
                    if (newFile.Length > 0 && newFile != blockRef.GetFileName())
                    {
                        // Callout block references change in place, while the page setup and label
                        // block are set back on the sheet set after they change.
                        blockRef.SetFileName(newFile);
                    }
                }
                AcSmAcDbBlockRecordReference labelBlockRef = db.GetSheetSet().GetDefLabelBlk();
                newFile = FetchFileFromDMS(labelBlockRef.GetFileName(), db);
                if (newFile.Length > 0 && newFile != labelBlockRef.GetFileName())
                {
                    labelBlockRef.SetFileName(newFile);
                    db.GetSheetSet().SetDefLabelBlk(labelBlockRef);
                }
            }
            catch
            {
            }
            finally
            {
                db.UnlockDb(db, true);
            }
        }

        private static bool IsVersionDir(string sDirectoryName)
        {
            return sDirectoryName.StartsWith(SheetSetProcessor.DMS_VERSION_PREFIX);
        }

        private static int GetFolderID(string sDirectoryName)
        {
            string sIDString = "";
            if (sDirectoryName.StartsWith(SheetSetProcessor.DMS_FOLDER_PREFIX) == true)
            {
                // Example: "dms00042" gives Substring(3, 5) = "00042", which parses to 42, and
                // "d1234567" gives Substring(1, 7) = "1234567". A "d" name shorter than eight
                // characters makes Substring throw, which GetDirectoryIdFromPath turns into 0.
                sIDString = sDirectoryName.Substring(SheetSetProcessor.DMS_FOLDER_PREFIX.Length, SheetSetProcessor.DMS_FOLDER_NUMBER_LEN);
            }
            else if (sDirectoryName.StartsWith(SheetSetProcessor.DMS_FOLDERLONG_PREFIX) == true)
            {
                sIDString = sDirectoryName.Substring(SheetSetProcessor.DMS_FOLDERLONG_PREFIX.Length, SheetSetProcessor.DMS_FOLDERLONG_NUMBER_LEN);
            }

            if (sIDString.Length == 0)
            {
                return 0;
            }
            int iID = 0;
            if (int.TryParse(sIDString, out iID) == true)
            {
                return iID;
            }
            return 0;
        }

        internal static int GetDirectoryIdFromPath(string sPath)
        {
            // Lower-casing lets the prefixes match regardless of the path's case.
            sPath = sPath.ToLower();
            int iFolderID = 0;
            try
            {
                DirectoryInfo info = new DirectoryInfo(Path.GetDirectoryName(sPath));
                iFolderID = GetFolderID(info.Name);
                // Example: for "...\dms00042\ver3\a.dwg", the directory "ver3" gives 0, so the
                // parent "dms00042" supplies 42.
                if (iFolderID == 0 && IsVersionDir(info.Name) == true)
                {
                    iFolderID = GetFolderID(info.Parent.Name);
                }
            }
            catch
            {
                // This also covers a path with no directory and a directory with no parent, both
                // of which throw above.
                return 0;
            }
            return iFolderID;
        }

        public static string FetchFileFromDMS(string sFilePath, AcSmDatabase db)
        {
            int iFolderID = GetDirectoryIdFromPath(sFilePath);
            if (iFolderID == 0)
            {
                return "";
            }
            System.Text.StringBuilder sbOdmaID = new System.Text.StringBuilder(255);
            uint val = odmaClient.odmaFindDocumentInFolder(iFolderID, Path.GetFileName(sFilePath), sbOdmaID);
            if (val == 0)
            {
                return "";
            }
            System.Text.StringBuilder sbPath = new System.Text.StringBuilder(255);
            odmaClient.DocumentOpenMode mode = odmaClient.DocumentOpenMode.DOCUMENTOPEN_ReadOnly;

            // Push and pop bracket the open so that the client's current document is restored on
            // both success and failure.
            odmaClient.PushCurrentDocument();
            if (odmaClient.documentOpen(sbOdmaID.ToString(), sbPath, 255, 16, ref mode, odmaClient.DocumentType.DOCUMENTTYPE_Default) == 0)
            {
                // Registers the opened copy with this database before returning its path.
                SheetSetMgr.Instance.AddCurrentDocumentToDatabase(db, sbPath.ToString());
                odmaClient.PopCurrentDocument();
                return sbPath.ToString();
            }
            odmaClient.PopCurrentDocument();
            return "";
        }

        public static string GetFileDMSLocation(string sFilePath)
        {
            int iFolderID = GetDirectoryIdFromPath(sFilePath);
            if (iFolderID == 0)
            {
                return "";
            }
            System.Text.StringBuilder sbOdmaID = new System.Text.StringBuilder(255);
            uint val = odmaClient.odmaFindDocumentInFolder(iFolderID, Path.GetFileName(sFilePath), sbOdmaID);
            if (val == 0)
            {
                return "";
            }
            System.Text.StringBuilder sp = new System.Text.StringBuilder(255);
            // The buffer carries the requested property name in; on success its contents are
            // returned, and on failure an empty string is returned.
            sp.Append("ODM_PW_MONIKER");
            if (odmaClient.odmaDocumentGetInfo(sbOdmaID.ToString(), 5, sp, 255) == 0)
            {
                return sp.ToString();
            }
            return "";
        }
    }
}
