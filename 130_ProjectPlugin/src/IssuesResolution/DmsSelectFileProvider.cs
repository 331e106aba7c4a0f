/*
 * Replaces the default file picker with the Dms document dialog, falls back to the base picker
 * when the user asks to switch, and returns local paths of the chosen documents.
 */
using System.Collections.Generic;
using System.Linq;
using DmsApi;
using IssuesPresentation;
using PwdiProjectPresentation;
using PwdiProjectPresentationDms;
using DmsInterfaces;

namespace ProjectPlugin.IssuesResolution
{
    public class DmsSelectFileProvider: DefaultSelectFileProvider
    {
            public override List<string> SelectFile(string dialogTitle, string fileTypeName, List<string> allowedExtenstions)
            {
                //show both Dropbox and DMS
                var allowMultiple = true;
                List<string> selectedFiles = null;

                // Builds the dialog filter: fileTypeName "Models" with ".rvt", ".ifc" gives
                // "Models (.rvt,.ifc)|.rvt;.ifc"; an empty extension list makes Aggregate throw
                // before any dialog opens.
                var filter = fileTypeName + " (" +
                             allowedExtenstions.Aggregate((a, b) => a + "," + b)
                             + ")|"
                             + allowedExtenstions.Aggregate((a, b) => a + ";" + b);

                // allowMultiple and selectedFiles are passed by ref, so the dialog fills the
                // chosen documents into selectedFiles.
                var dResult = Dms.Provider.UI.SelectDocuments(
                       dialogTitle
                       , filter
                       , string.Empty
                       , true
                       , true
                       , ref allowMultiple
                       , ref selectedFiles);

                switch (dResult)
                {
                    case DmsDialogResult.Cancel:
                        return new List<string>();

                    case DmsDialogResult.SwitchToDropbox:
                        return base.SelectFile(dialogTitle, fileTypeName, allowedExtenstions);

                    case DmsDialogResult.OK:
                        var result = new List<string>();
                        foreach (var file in selectedFiles)
                        {
                            string localDocument;
                            // Each chosen document is downloaded to a local copy; documents whose
                            // update fails are dropped, so the result can be shorter than the
                            // selection.
                            if (Dms.Provider.Document.UpdateLocalCopy(file, UpdateDocumentFlags.DownloadFile,
                                out localDocument))
                                result.Add(localDocument);
                        }
                        return result;
                }

                // Any other dialog result yields an empty list, the same as Cancel.
                return new List<string>();
            }
    }
}
