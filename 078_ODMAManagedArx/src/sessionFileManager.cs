/*
 * Registers a sheet set database's document with the session file manager. It first resolves the
 * document ID and path through odmaClient, then looks up the document's GUID, then adds a "DST"
 * entry with the sheet set name and an "ACAD" entry. Any exception is logged and not rethrown.
 */
using System;
using System.Windows;
using System.Text;

using Autodesk.AutoCAD.DatabaseServices;

using Interop.ACSMCOMPONENTS19Lib;

namespace ODMAManagedArx
{
    class sessionFileManager
    {
        public static void addDocument(ODMAManagedArx.SheetSetDBDescriptor descr)
        {
            try
            {
                SessionFileMgr.ISessionFileMgr sfm = (SessionFileMgr.ISessionFileMgr)SessionFileMgr.SFMFactory.getSFMnet();

                StringBuilder sbDocumentID = new StringBuilder(255);
                StringBuilder asFullFileName = new StringBuilder(255);

                // A zero return means the lookup succeeded; both buffers pass their 255-character
                // capacity so the call can bound its writes.
                if (0 == (int)odmaClient.documentGetIDAndPath(descr.dbDocumentID, sbDocumentID, sbDocumentID.Capacity, asFullFileName, asFullFileName.Capacity))
                {
                    Guid guid = sfm.GetDocumentId("ODMA", sbDocumentID.ToString());
                    // An empty GUID means the document is unknown to the manager, and nothing is
                    // added.
                    if (guid != Guid.Empty)
                    {
                        sfm.AddManagedDocument(ref guid, "DST", ((IAcSmSheetSet)((IAcSmDatabase)descr.Database).GetSheetSet()).GetName());
                        sfm.AddManagedDocument(ref guid, "ACAD", "0");
                    }
                }
            }
            catch (System.Exception ex)
            {
                odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_ERROR, "Add DST document to SFM exception:" + ex.Message);
            }
        }
    }
}
