/*
 * File picker that first offers a document-management browse dialog and uses the base local picker
 * when the user chooses to pick from disk. Chosen documents are copied locally with
 * UpdateLocalCopy, and the local paths are returned. Cancel or a failed copy yields an empty
 * string or list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DmsApi;
using IssuesPresentation;

using PwdiProjectPresentationDms;

namespace ProjectPlugin.IssuesResolution
{
    public class DmsSelectFileProvider : DefaultSelectFileProvider
    {
        public override string SelectFile(string dialogTitle, string fileTypeName, List<string> allowedExtenstions)
        {
            bool multiple = true;
            string selection = null;

            bool anyIncluded = false;
            // "*.*" is dropped from the management filter only when other extensions exist, and it
            // is put back for the disk fallback through anyIncluded.
            if (allowedExtenstions.Count > 1 && allowedExtenstions.Contains("*.*"))
            {
                anyIncluded = true;
                allowedExtenstions = new List<string>(allowedExtenstions.Where(s => s != "*.*").ToList());
            }

            // Builds "name (exts)|exts||"; for example, CAD with *.dwg and *.dxf gives "CAD
            // (*.dwg,*.dxf)|*.dwg;*.dxf||". Aggregate needs at least one extension.
            String filter = ""
                + fileTypeName + " (" + allowedExtenstions.Aggregate((a, b) => a + "," + b) + ")|"
                + allowedExtenstions.Aggregate((a, b) => a + ";" + b) + "|"+ "|";

            DmsDialogResult result = Dms.Provider.UI.SelectDocument(dialogTitle, filter, string.Empty, true, true,
                ref multiple, out selection);
            if (result == DmsDialogResult.Cancel)
            {
                return string.Empty;
            }
            else if (result == DmsDialogResult.FromDisk)
            {
                // Union appends "*.*" after the remaining extensions, so the local picker again
                // offers all files.
                return base.SelectFile(dialogTitle, fileTypeName, anyIncluded 
                    ? allowedExtenstions.Union(new[] {"*.*"}).ToList()
                    : allowedExtenstions);
            }
            if (result == DmsDialogResult.OK)
            {
                string downloadedFilePath;
                // If the local copy fails, the method falls through to return an empty string.
                if (Dms.Provider.Document.UpdateLocalCopy(selection, UpdateDocumentFlags.Default, out downloadedFilePath))
                {
                    return downloadedFilePath;
                }
            }
            return string.Empty;

        }

        public override List<string> SelectFiles(string dialogTitle, string fileTypeName, List<string> allowedExtenstions)
        {
            bool multiple = true;
            List<string> selection = null;

            // Unlike SelectFile, this method keeps "*.*" in the filter as given.
            String filter = ""
              + fileTypeName + " (" + allowedExtenstions.Aggregate((a, b) => a + "," + b) + ")|"
              + allowedExtenstions.Aggregate((a, b) => a + ";" + b) + "|" + "|";

            DmsDialogResult result = Dms.Provider.UI.SelectDocuments(dialogTitle, filter, string.Empty, true, true,
                ref multiple, out selection);

            List<string> ret = new List<string>();
            if (result == DmsDialogResult.Cancel)
            {
                return ret;
            }

            if (result == DmsDialogResult.FromDisk)
            {
                return base.SelectFiles(dialogTitle, fileTypeName, allowedExtenstions);
            }
            if (result == DmsDialogResult.OK)
            {
                // Documents whose local copy fails are skipped, so the result can be shorter than
                // the selection.
                foreach (string sel  in selection)
                {
                    string downloadedFilePath;
                    if (Dms.Provider.Document.UpdateLocalCopy(sel, UpdateDocumentFlags.Default, out downloadedFilePath))
                    {
                        ret.Add(downloadedFilePath);
                    }
                }
                return ret;
            }
            // Any other dialog result gives an empty list.
            return ret;
        }
    }
}
