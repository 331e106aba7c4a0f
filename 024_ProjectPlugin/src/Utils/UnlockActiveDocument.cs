/*
 * For its lifetime, swaps the active document out for a temporary copy. The constructor saves the
 * active document under a temporary file name. Dispose reopens the original path, closes the copy
 * without saving and deletes the file. Errors in either step are written to the logs instead of
 * thrown.
 */
using System;
using System.IO;
using Autodesk.Revit.DB;
using UMP = PwdiProjectPresentation.Messages.Ump;

namespace ProjectPlugin.Utils
{
    class UnlockActiveDocument : IDisposable
    {
        private readonly Document _temporaryDoc;
        private readonly string _activeDocumentPath;
        private readonly string _temporaryFile;
        public UnlockActiveDocument()
        {
            try
            {
                _activeDocumentPath = Application.Instance.UIApp.ActiveUIDocument.Document.PathName;

                // GetTempFileName creates an empty file, so it is deleted to let SaveAs write a
                // new file there. After SaveAs the open document has that path, so the same object
                // is kept as _temporaryDoc.
                _temporaryFile = Path.GetTempFileName();
                File.Delete(_temporaryFile);
                Application.Instance.UIApp.ActiveUIDocument.Document.SaveAs(_temporaryFile);
                _temporaryDoc = Application.Instance.UIApp.ActiveUIDocument.Document;
            }
            catch (Exception ex)
            {
                UMP.Provider.WriteError("Cannot unlock the currently opened document:", true);
                Dms.Provider.WriteError(ex.Message);
            }
        }
        public void Dispose()
        {
            try
            {
                // The original is reopened and activated before the temporary document is closed.
                // Fields left empty by a failed constructor are skipped.
                if (!string.IsNullOrEmpty(_activeDocumentPath)) Application.Instance.UIApp.OpenAndActivateDocument(_activeDocumentPath);
                if (_temporaryDoc != null) _temporaryDoc.Close(false);
                if (!string.IsNullOrEmpty(_temporaryFile)) File.Delete(_temporaryFile);
            }
            catch (Exception ex)
            {
                UMP.Provider.WriteError("Cannot revert the active document after unlock:" + ex.Message, true);
                Dms.Provider.WriteError(ex.Message);
            }
        }
    }
}
