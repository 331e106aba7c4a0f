/*
 * Frees the file of Revit's active document for the span of a using block and restores it
 * afterwards. The constructor records the document path and saves the document under a temporary
 * file name, so the open document no longer refers to its original file. Dispose reopens the
 * original path, closes the temporary copy without saving and deletes the temporary file.
 */
using System;
using System.IO;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using DmsApi;
using DmsApi.Dto;
using Dms = DmsApi.Interfaces.Dms;
using Messages = ZalteRenPresentation.Messages;

namespace ProjectPlugin.Utils
{
    public class UnlockActiveDocument : IDisposable
    {
        private readonly string _activeDocumentPath;
        private readonly string _temporaryFile;
        private readonly Document _temporaryDoc;

        public UnlockActiveDocument()
        {
            try
            {
                _activeDocumentPath = Application.Instance.UIApp.ActiveUIDocument.Document.PathName;

                _temporaryFile = Path.GetTempFileName();
                // Path.GetTempFileName creates an empty file; deleting it leaves a unique, unused
                // path for SaveAs to write to.
                File.Delete(_temporaryFile);
                Application.Instance.UIApp.ActiveUIDocument.Document.SaveAs(_temporaryFile);

                _temporaryDoc = Application.Instance.UIApp.ActiveUIDocument.Document;
            }
            catch (Exception e)
            {
                // Fields not reached before the failure stay null, and Dispose skips each step
                // whose field is null or empty.
                Messages.Ump.Provider.WriteError("Cannot unlock the currently opened document:", true);
                Dms.Provider.WriteError(e.Message);
            }
        }

        public void Dispose()
        {
            try
            {
                if (!String.IsNullOrEmpty(_activeDocumentPath))
                {
                    // The original file is opened and made active before the temporary document is
                    // closed, because the Revit API cannot close the active document.
                    Application.Instance.UIApp.OpenAndActivateDocument(_activeDocumentPath);
                }

                if (null != _temporaryDoc) _temporaryDoc.Close(false);
                if (!String.IsNullOrEmpty(_temporaryFile)) File.Delete(_temporaryFile);
            }
            catch (Exception e)
            {
                Messages.Ump.Provider.WriteError("Cannot revert the active document after unlock:" + e.Message, true);
                Dms.Provider.WriteError(e.Message);
            }
        }
    }
}
