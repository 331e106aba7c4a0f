/*
 * Adapts a DMS document to IProjectDocument by passing each call to the wrapped DmsDocument. Each
 * boolean result becomes OK on success or Forbidden on failure.
 */
using DmsApi;
using DmsApi.Storage;
using PwdiProjectPresentationDms;
using System.Net;

namespace PwdiProjectPresentation.ProjectStorage
{
    public class PwProjectDocument : IProjectDocument
    {
        private readonly DmsDocument _doc;

        internal PwProjectDocument(DmsDocument doc)
        {
            _doc = doc;
        }

        public string Moniker => _doc.Moniker;

        public HttpStatusCode Close()
        {
            // Closes in KeepStorageCheckout mode rather than releasing the checkout here.
            return _doc.Close(CloseDocumentMode.KeepStorageCheckout)
                ? HttpStatusCode.OK
                : HttpStatusCode.Forbidden;
        }

        public HttpStatusCode Free()
        {
            return _doc.Free() ? HttpStatusCode.OK : HttpStatusCode.Forbidden;
        }

        public HttpStatusCode Lock()
        {
            return _doc.Lock() ? HttpStatusCode.OK : HttpStatusCode.Forbidden;
        }

        public HttpStatusCode Purge()
        {
            return _doc.Purge() ? HttpStatusCode.OK : HttpStatusCode.Forbidden;
        }

        public HttpStatusCode SaveLocally()
        {
            return _doc.SaveLocally() ? HttpStatusCode.OK : HttpStatusCode.Forbidden;
        }

        public HttpStatusCode Unlock()
        {
            return _doc.Unlock(true) ? HttpStatusCode.OK : HttpStatusCode.Forbidden;
        }

        public HttpStatusCode UpdateLocalCopy()
        {
            return _doc.UpdateLocalCopy(UpdateDocumentFlags.Force) ? HttpStatusCode.OK : HttpStatusCode.Forbidden;
        }

        public HttpStatusCode UpdateServerCopy()
        {
            return _doc.UpdateServerCopy() ? HttpStatusCode.OK : HttpStatusCode.Forbidden;
        }

        public DmsApi.Storage.DmsDocument AsDmsDocument()
        {
            return _doc;
        }

        /// <summary>
        /// Always true, since the wrapper is built from an existing DMS document.
        /// </summary>
        public bool Exists => true;

        public string ApplicationFilePath => _doc.ApplicationFilePath;

        /// <summary>
        /// True only when the document state has the CheckedOut flag and the DMS reports the
        /// document as out to the current user; a checkout by someone else gives false.
        /// </summary>
        public bool Locked => (_doc.State & DocumentStates.CheckedOut) == DocumentStates.CheckedOut && Dms.Provider.DocumentInfo.GetIsOutToMe(_doc.OdmaId);

        public string ID => _doc.OdmaId;

        public string FolderOdmaId => _doc.Folder.OdmaId;

        /// <summary>
        /// Fills the localized message with the user who last checked the document out.
        /// </summary>
        public string LockDetails => string.Format(LocalizedStrings.TheDocumentIsLockedBy0, _doc.LastCheckedoutBy);
    }
}
