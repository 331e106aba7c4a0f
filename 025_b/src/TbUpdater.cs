/// <summary>
/// Copies DMS document properties into a drawing's title-block attributes, or copies those
/// attribute values back into the DMS, matching attributes by tag through a fixed table.
/// FindDocument picks out a drawing open in the host by name. UpdateTitleblocks and XrefUpdater use
/// it to tell an open drawing from one that exists only on disk.
/// </summary>
public class TbUpdater : ODMAManagedArx.IDWGTitleblockUpdater
{
    // The title-block attributes that show DMS document properties, by tag (its body was native).
    private static readonly System.Collections.Generic.Dictionary<string, int> s_properties =
        new System.Collections.Generic.Dictionary<string, int>(System.StringComparer.OrdinalIgnoreCase)
        {
            { "NAME", ODMAManagedArx.odmaClient.ODM_NAME },
            { "TITLE", ODMAManagedArx.odmaClient.ODM_TITLETEXT },
            { "AUTHOR", ODMAManagedArx.odmaClient.ODM_AUTHOR },
            { "VERSION", ODMAManagedArx.odmaClient.ODM_DOCVERSION },
            { "CHECKEDOUTBY", ODMAManagedArx.odmaClient.ODM_CHECKEDOUTBY },
        };

    /// <summary>
    /// Case-insensitive linear scan of the open documents. Null means the path is not open, which
    /// callers treat as read-from-file or as nothing to do.
    /// </summary>
    internal static Autodesk.AutoCAD.ApplicationServices.Document FindDocument(string path)
    {
        foreach (Autodesk.AutoCAD.ApplicationServices.Document doc in Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager)
            if (string.Equals(doc.Name, path, System.StringComparison.OrdinalIgnoreCase))
                return doc;
        return null;
    }

    // UpdateDrawing writes the document's DMS properties into the drawing's title blocks; UpdateDMS writes the
    // title blocks' values back to the document in the DMS. A drawing that the host has not open (a sheet of a sheet
    // set) is read from its file, and written back when its title blocks changed.
    public bool UpdateTitleblocks(string path, string odmaid, ODMAManagedArx.TBUpdateType updateType)
    {
        Autodesk.AutoCAD.ApplicationServices.Document doc = FindDocument(path);
        // Returns false when the drawing is neither open nor on disk, so nothing is read or
        // changed.
        if (doc == null && !System.IO.File.Exists(path))
            return false;
        bool updated = false;
        // A drawing that exists only as a file gets an empty database with no default content and
        // no document, and the file is read into it.
        var db = doc != null ? doc.Database : new Autodesk.AutoCAD.DatabaseServices.Database(false, true);
        if (doc == null)
            db.ReadDwgFile(path, System.IO.FileShare.ReadWrite, true, "");
        using (var tr = db.TransactionManager.StartTransaction())
        {
            var table = tr.GetObject<Autodesk.AutoCAD.DatabaseServices.BlockTable>(db.BlockTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead);
            foreach (Autodesk.AutoCAD.DatabaseServices.ObjectId recordId in table)
            {
                var record = tr.GetObject<Autodesk.AutoCAD.DatabaseServices.BlockTableRecord>(recordId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead);
                // Only layout records, model space and paper space layouts, are scanned, so block
                // references nested inside other block definitions are not reached.
                if (record == null || !record.IsLayout)
                    continue;
                foreach (Autodesk.AutoCAD.DatabaseServices.ObjectId entityId in record)
                {
                    var block = tr.GetObject<Autodesk.AutoCAD.DatabaseServices.BlockReference>(entityId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead);
                    // Entities that do not come back as block references are skipped.
                    if (block == null)
                        continue;
                    foreach (Autodesk.AutoCAD.DatabaseServices.ObjectId attributeId in block.AttributeCollection)
                    {
                        var attribute = tr.GetObject<Autodesk.AutoCAD.DatabaseServices.AttributeReference>(attributeId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite);
                        int property;
                        // Tags match without regard to case, e.g. "Title" maps to ODM_TITLETEXT.
                        // Attributes with any other tag are left alone.
                        if (attribute == null || !s_properties.TryGetValue(attribute.Tag, out property))
                            continue;
                        if (updateType == ODMAManagedArx.TBUpdateType.UpdateDMS)
                        {
                            ODMAManagedArx.odmaClient.NativeMethods.odmaDocumentSetInfo(odmaid, property, attribute.TextString);
                            // updated is set for every matched attribute, whatever
                            // odmaDocumentSetInfo returns.
                            updated = true;
                            continue;
                        }
                        var value = new System.Text.StringBuilder(255);
                        // The attribute is overwritten only when the DMS returns the property; a
                        // failed read leaves its text unchanged.
                        if (ODMAManagedArx.odmaClient.NativeMethods.odmaDocumentGetInfo(odmaid, property, value, 255) == ODMAManagedArx.odmaClient.ErrorCodes.ODMACL_Success)
                        {
                            attribute.TextString = value.ToString();
                            updated = true;
                        }
                    }
                }
            }
            tr.Commit();
        }
        // Only a drawing read from disk is saved, and only when attributes changed in the
        // UpdateDrawing direction; open drawings are left for the host to save.
        if (doc == null && updated && updateType == ODMAManagedArx.TBUpdateType.UpdateDrawing)
            db.SaveAs(path, Autodesk.AutoCAD.DatabaseServices.DwgVersion.Current);
        return updated;
    }
}
