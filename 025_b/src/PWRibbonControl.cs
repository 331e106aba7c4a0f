/*
 * Creates the DMS on/off provider and a ribbon built on it, and refreshes the provider once the
 * ribbon reports it is ready. Show and Uninitialise act on the same static ribbon, and Show does
 * nothing until Initialize has run. XrefUpdater points the xrefs of an open drawing at local
 * copies of documents found in that drawing's DMS folder.
 */
using System;

public class PWRibbonControl
{
    private static ODMAManagedArx.PWRibbon s_PWRibbon = null;

    private static System.EventHandler RibbonInitHandler = null;

    private static unsafe void RibbonInitialisedHandler(Object sender, EventArgs args)
    {
        ODMAManagedArx.DmsOnOffProvider.RaiseUpdateEvent();
    }

    public static void Initialize()
    {
        ODMAManagedArx.DmsOnOffProvider.Instance = new ODMAManagedArx.DmsOnOffProvider();
        s_PWRibbon = new ODMAManagedArx.PWRibbon(ODMAManagedArx.DmsOnOffProvider.Instance);
        RibbonInitHandler = new System.EventHandler(RibbonInitialisedHandler);
        // Subscribed before Initialize, so a RibbonInitialised event raised during that call still
        // reaches the handler.
        s_PWRibbon.RibbonInitialised += RibbonInitHandler;
        s_PWRibbon.Initialize();
    }

    public static void Show(bool bShow)
    {
        if (s_PWRibbon != null)
            s_PWRibbon.ShowRibbonTab(bShow, true);
    }

    public static void Uninitialise()
    {
        if (RibbonInitHandler != null)
        {
            // Removes the same delegate that was added. RibbonInitHandler is null when Initialize
            // never ran, and then nothing is removed.
            s_PWRibbon.RibbonInitialised -= RibbonInitHandler;
        }
        RibbonInitHandler = null;
        s_PWRibbon = null;
        ODMAManagedArx.DmsOnOffProvider.Instance = null;
    }
}
public class XrefUpdater : ODMAManagedArx.IXrefPathUpdater
{
    // Points the xrefs of a drawing that came from the DMS at the local copies of the documents they name, found in
    // the drawing's DMS folder and fetched (read-only when asked); its body was native.
    public void UpdateXrefPaths(string path, bool readOnly)
    {
        int folderId = ODMAManagedArx.SheetSetProcessor.GetDirectoryIdFromPath(path);
        Autodesk.AutoCAD.ApplicationServices.Document doc = TbUpdater.FindDocument(path);
        // A folder id of zero, or a drawing not open in the host, means there is nothing to
        // update.
        if (folderId == 0 || doc == null)
            return;
        var db = doc.Database;
        using (var tr = db.TransactionManager.StartTransaction())
        {
            var table = tr.GetObject<Autodesk.AutoCAD.DatabaseServices.BlockTable>(db.BlockTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead);
            foreach (Autodesk.AutoCAD.DatabaseServices.ObjectId id in table)
            {
                var record = tr.GetObject<Autodesk.AutoCAD.DatabaseServices.BlockTableRecord>(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite);
                if (record == null || !record.IsFromExternalReference || string.IsNullOrEmpty(record.PathName))
                    continue;
                var odmaId = new System.Text.StringBuilder(255);
                // Looks up the xref by file name alone, e.g. "C:\old\base.dwg" searches the folder
                // for "base.dwg". A result of zero skips that xref.
                if (ODMAManagedArx.odmaClient.NativeMethods.odmaFindDocumentInFolder(folderId, System.IO.Path.GetFileName(record.PathName), odmaId) == 0)
                    continue;
                var localPath = new System.Text.StringBuilder(255);
                var openMode = readOnly ? ODMAManagedArx.odmaClient.DocumentOpenMode.DOCUMENTOPEN_ReadOnly : ODMAManagedArx.odmaClient.DocumentOpenMode.DOCUMENTOPEN_ReferenceCopy;
                // PathName changes only when the open succeeds; otherwise the xref keeps its old
                // path.
                if (ODMAManagedArx.odmaClient.NativeMethods.documentOpen(odmaId.ToString(), localPath, 255, ODMAManagedArx.odmaClient.ODM_SILENT, ref openMode, ODMAManagedArx.odmaClient.DocumentType.DOCUMENTTYPE_Reference) == ODMAManagedArx.odmaClient.ErrorCodes.ODMACL_Success)
                    record.PathName = localPath.ToString();
            }
            // Without Commit, the path changes are discarded when the transaction is disposed.
            tr.Commit();
        }
    }
}
