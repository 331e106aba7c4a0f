/*
 * Wraps a COM polling set that watches local files and reports changes. The constructor creates
 * the set and registers a private callback object on it. When the COM side calls DocumentsChanged
 * with a GUID, the callback resolves it to an ODMA id through the shared integrator and raises its
 * internal event. The outer class logs that at trace severity and raises its own documentChanged
 * event. The add, remove, start and stop methods turn any exception into a false return.
 */
using System;
using pwintegrator.Interop;
using System.Windows.Forms;
using DS;
using PWIntegratorNet;

namespace PWIntegratorNet
{
    public class PWPollingSet
    {
        PollingSet pollingSet;
        PWPollingSetCallback callback = new PWPollingSetCallback();
        /// <summary>
        /// Set false by a successful AddDocument and true by Clear; RemoveDocument leaves it
        /// unchanged, so it stays false after every document is removed.
        /// </summary>
        bool isEmpty;

        public PWPollingSet()
        {
            
            pollingSet = new PollingSetClass();
            
            pollingSet.SetCallback(callback);
            this.isEmpty = true;
            // Subscribing here chains the callback's event to this wrapper for its whole lifetime.
            this.callback.documentChanged += new PWPollingSetCallback.DocumentChangedEventHandler(callback_documentChanged);
        }

        public bool AddDocument(string localpath)
        {
            try
            {
                this.pollingSet.AddDocument(localpath);
                this.isEmpty = false;
            }
            catch
            {
                // The exception is swallowed, and isEmpty keeps its previous value.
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
                // Write-only; the value is passed straight to the COM polling set.
                this.pollingSet.SetTimeToWait(value);
            }
        }

        public void Clear()
        {
            this.pollingSet.Clear();
            this.isEmpty = true;
        }

        public bool IsEmpty()
        {
            return this.isEmpty;
        }
       
        public delegate void DocumentChangedEventHandler(object sender, DocumentChangedEventArgs e);
        public event DocumentChangedEventHandler documentChanged;

        void callback_documentChanged(object sender, PWPollingSet.DocumentChangedEventArgs e)
        {
            Integrator.I.WriteOdmaLogMessage((int)LOGGER_SEVERITY.LOG_TRACE, "Document changed: " + e.OdmaID.ToString());
            if (documentChanged != null)
            {
                // Re-raised with this wrapper as sender, so subscribers never see the private
                // callback object.
                documentChanged(this, e);
            }
    
        }



        public class DocumentChangedEventArgs : PWProvider.OpenEventArgs
        {
            public DocumentChangedEventArgs(string sOdmaid)
                : base(sOdmaid)
            {
                
            }
        }

        private class PWPollingSetCallback : IPollingSetCallback
        {
            internal delegate void DocumentChangedEventHandler(object sender, PWPollingSet.DocumentChangedEventArgs e);
            internal event DocumentChangedEventHandler documentChanged;

            public void DocumentsChanged(Guid docGuid)
            {
                // The GUID is resolved on every notification, even when no handler is attached.
                string odmaid = Integrator.I.GetODMAIdByGUID(docGuid);

                if (documentChanged != null)
                {
                    documentChanged(this, new PWPollingSet.DocumentChangedEventArgs(odmaid));
                }

            }
        }



    }
}
