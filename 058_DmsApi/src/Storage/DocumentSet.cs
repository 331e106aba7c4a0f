/*
 * Keeps the documents related to one master document in a dictionary keyed by OdmaId and
 * reconciles it with the id list that a subclass supplies. Initialise opens ids that are missing
 * through the master's storage, refreshes existing ones on request, and closes entries that are no
 * longer listed. Dispose stops polling and closes everything, but only after Initialise has run.
 * StartPolling watches the current ids and re-raises their change events. MasterDocument must be
 * set before Initialise or StartPolling is called.
 */
using System;
using DmsApi.Interfaces;
using System.Collections.Generic;

namespace DmsApi.Storage
{
    public abstract class DocumentSet : IDisposable
    {
        internal DmsDocument MasterDocument { get; set; }

        internal Dictionary<string, DmsDocument> Documents = new Dictionary<string, DmsDocument>();

        internal void CloseAll()
        {
            // Every document is closed before Clear, so the loop never sees the dictionary change.
            foreach (DmsDocument doc in Documents.Values) doc.Close(CloseDocumentMode.Default);
            Documents.Clear();
        }

        public DmsDocument GetDocument(string odmaid)
        {
            if (Documents.ContainsKey(odmaid)) return Documents[odmaid];
            else return null;
        }


        private bool initialised;
        /// <summary>
        /// Returns true if set already initialised 
        /// </summary>
        public bool Initialised { get { return initialised; } }
        /// <summary>
        /// Subclasses ask the provider on each read, so Initialise reads it once and works from
        /// that single snapshot.
        /// </summary>
        protected abstract List<string> SetDocumentIds { get; }
        /// <summary>
        /// Initialises set and opens all documents with most fast-weighted options
        /// </summary>
        public void Initialise()
        {
            // Fastest defaults: read-only, no reference fetch, reuse of an already opened copy, no
            // version updates and no progress display.
            Initialise(OpenDocumentMode.ReadOnly | OpenDocumentMode.NoReferencesFetch | OpenDocumentMode.NoFetchIfOpened | OpenDocumentMode.NoUpdateReferenceVersionsOnFetch | OpenDocumentMode.NoProgressOnFetch);
        }

        /// <summary>
        /// Initialises set and opens all documents with specified open mode
        /// </summary>
        /// <param name="mode"></param>
        public void Initialise(OpenDocumentMode mode)
        {
            if (Documents == null) Documents = new Dictionary<string, DmsDocument>();
            List<string> setDocs = SetDocumentIds;
            foreach (string docOdmaid in setDocs)
            {
                if (Documents.ContainsKey(docOdmaid))
                {
                    // An id already in the set is only refreshed, and only when RefreshCopy is
                    // requested.
                    if ((mode & OpenDocumentMode.RefreshCopy) == OpenDocumentMode.RefreshCopy) Documents[docOdmaid].UpdateLocalCopy();
                }
                else
                {
                    DmsDocument doc = MasterDocument.Storage.Open(docOdmaid, mode);
                    // A failed open leaves the id out, so the next Initialise tries to open it
                    // again.
                    if (doc != null)
                    {
                        doc.SetMasterDocument = MasterDocument;
                        Documents.Add(docOdmaid, doc);
                    }
                }
            }

            //Closing removed references
            List<string> docsToRemove = new List<string>();
            // Keys are collected first because removing them while enumerating Keys would throw.
            // Example: if the set holds {A,B} and the provider now lists {B,C}, C is opened, A is
            // closed silently and B is kept.
            foreach (string docOdmaid in Documents.Keys) if (!setDocs.Contains(docOdmaid)) docsToRemove.Add(docOdmaid);
            foreach (string docOdmaid in docsToRemove)
            {
                Documents[docOdmaid].Close(CloseDocumentMode.ForceSilent);
                Documents.Remove(docOdmaid);
            }


            initialised = true;
        }

        #region IDisposible implementation

        protected virtual void Dispose(bool disposing)
        {
            StopPolling();
            if (Initialised) CloseAll();
        }

        ~DocumentSet()
        {
            Dispose(false);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion /IDisposible implementation

        #region Polling

        IPollingSet pollingSet;
        DocumentChangedEventHandler m_handler;
        public event DocumentChangedEventHandler DocumentChanged;
        /// <summary>
        /// Starts polling for existing references
        /// </summary>
        /// <returns></returns>
        public bool StartPolling()
        {
            pollingSet = MasterDocument.DMS.CreatePollingSet();
            foreach (string docOdmaid in SetDocumentIds) pollingSet.AddDocument(docOdmaid);
            if (m_handler != null) pollingSet.DocumentChanged -= m_handler;
            m_handler = new DocumentChangedEventHandler(pollingSet_DocumentChanged);
            pollingSet.DocumentChanged += m_handler;
            return pollingSet.Start();
        }

        public bool StopPolling()
        {
            // Returns false when StartPolling was never called.
            if (pollingSet == null) return false;
            if (m_handler != null) pollingSet.DocumentChanged -= m_handler;
            return pollingSet.Stop();
        }

        void pollingSet_DocumentChanged(object sender, DocumentChangedEventArgs e)
        {
            // The event is re-raised with this set as sender rather than the polling set.
            if (DocumentChanged != null) DocumentChanged(this, e);
        }

        #endregion

    }
}
