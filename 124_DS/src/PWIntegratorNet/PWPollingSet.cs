/*
 * Wraps an interop PollingSet that watches local document paths. A nested callback object is
 * registered with it. When the set reports a changed document Guid, the callback looks up its ODMA
 * id through Integrator.I and raises its own event. PWPollingSet handles that event by writing a
 * log message and re-raising its public documentChanged with itself as sender. AddDocument,
 * RemoveDocument, Start and Stop catch any exception and return false instead of throwing.
 */
using System;
using pwintegrator.Interop;
using System.Runtime.InteropServices;

using PWIntegratorNet;

namespace PWIntegratorNet
{
    public class PWPollingSet
    {
        // Implements IPollingSetCallback
        private class PWPollingSetCallback: IPollingSetCallback
        {
            internal event DocumentChangedEventHandler documentChanged;
            public void DocumentsChanged(Guid docGuid)
            {
                // The lookup runs before the subscriber check, so it happens even when no handler
                // is attached.
                string sOdmaid = Integrator.I.GetODMAIdByGUID(docGuid);
                if(documentChanged != null)
                {
                    documentChanged.Invoke(this, new DocumentChangedEventArgs(sOdmaid));
                }
            }

            internal delegate void DocumentChangedEventHandler(object sender, DocumentChangedEventArgs e);

        }
        private PollingSet pollingSet;
        /// <summary>
        /// Tracks only this wrapper's view: true after construction and Clear, false after a
        /// successful AddDocument. RemoveDocument never sets it back, so removing every document
        /// one by one still leaves IsEmpty false.
        /// </summary>
        private bool isEmpty;


        private PWPollingSetCallback callback = new PWPollingSetCallback();
        public PWPollingSet()
        {
            this.pollingSet = new PollingSetClass();
            this.pollingSet.SetCallback(this.callback);
            this.isEmpty = true;//initially there is no document to poll for

            // This subscription is the only link from the interop callback to the public
            // documentChanged event.
            this.callback.documentChanged += new PWPollingSetCallback.DocumentChangedEventHandler(callback_documentChanged);
        }
        /// <summary>
        /// On failure the exception is swallowed and isEmpty keeps its previous value.
        /// </summary>
        public bool AddDocument(string localpath)
        {
            try
            {
                this.pollingSet.AddDocument(localpath);
                this.isEmpty = false;

            }
            catch
            {
                return false;
            }
            return true;

        }
        public bool RemoveDocument(string localpath)
        {
            try
            {

                this.pollingSet.RemoveDocument(localpath);
                

               
            }
            catch
            {
                return false;
            }
             return true;
        }
        /// <summary>
        /// Starts the watch
        /// </summary>
        public bool Start()
        {
            try
            {
                this.pollingSet.Start();
            }
            catch
            {
                return false;
            }
            return true;

        }
        /// <summary>
        /// Stops watching
        /// </summary>
        public bool Stop()
        {
            try
            {
                this.pollingSet.Stop();
            }
            catch
            {
                return false;
            }
            return true;
        }
        public uint TimeToWait
        {
            set
            {
                this.pollingSet.SetTimeToWait(value);
            }
        }
        /// <summary>
        /// Unlike the add, remove, start and stop methods, Clear has no try/catch, so interop
        /// exceptions reach the caller.
        /// </summary>
        public void Clear()
        {

            this.pollingSet.Clear();
            this.isEmpty = true;//we are clearing the set, hence it is empty
        }
        public bool IsEmpty()
        {
            return this.isEmpty;
        }

       
        //DocumentChanged
        // Fires when a document was changed
        public delegate void DocumentChangedEventHandler(object sender, DocumentChangedEventArgs e);


        //DocumentChanged
        // Fires when a document was changed
        public class DocumentChangedEventArgs : PWProvider.OpenEventArgs
        {
            public DocumentChangedEventArgs(string sOdmaid)
                : base(sOdmaid)
            {
            }
        }

        public event DocumentChangedEventHandler documentChanged;

        /// <summary>
        /// The OdmaID comes from the PWProvider.OpenEventArgs base, filled from the id passed to
        /// the constructor. The original sender is replaced with this PWPollingSet before
        /// forwarding.
        /// </summary>
        private void callback_documentChanged(object sender, DocumentChangedEventArgs e)
        {
            Integrator.I.WriteOdmaLogMessage(-5,
                                            "Document changed: " + e.OdmaID.ToString());

            if (this.documentChanged != null)
            {
                this.documentChanged(this, e);
            }
        }


    }
}
