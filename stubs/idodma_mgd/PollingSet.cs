// Stand-in for the DMS client's polling of documents: reports a document whose server copy changed.
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using DmsApi;
using DmsApi.Interfaces;

namespace PwIntegrationProvider
{
    internal class PollingSet : IPollingSet
    {
        readonly Provider m_provider;
        readonly Dictionary<string, DateTime> m_documents = new Dictionary<string, DateTime>();
        long m_timeToWait = 1000;
        Timer m_timer;

        public PollingSet(Provider provider)
        {
            m_provider = provider;
        }

        public event DocumentChangedEventHandler DocumentChanged;

        DateTime Stamp(string odmaid)
        {
            string file = m_provider.Data.DocFile(odmaid);
            return file == null ? DateTime.MinValue : File.GetLastWriteTimeUtc(file);
        }

        public bool AddDocument(string documentOdmaid)
        {
            lock (m_documents) m_documents[documentOdmaid] = Stamp(documentOdmaid);
            return true;
        }

        public bool RemoveDocument(string documentOdmaid)
        {
            lock (m_documents) return m_documents.Remove(documentOdmaid);
        }

        public bool SetTimeToWait(long milliseconds)
        {
            m_timeToWait = milliseconds;
            return true;
        }

        public bool Start()
        {
            Stop();
            m_timer = new Timer(_ => Poll(), null, m_timeToWait, m_timeToWait);
            return true;
        }

        public bool Stop()
        {
            if (m_timer != null) m_timer.Dispose();
            m_timer = null;
            return true;
        }

        public bool Sleep(long milliseconds)
        {
            Thread.Sleep((int)milliseconds);
            Poll();
            return true;
        }

        public bool Clear()
        {
            lock (m_documents) m_documents.Clear();
            return true;
        }

        void Poll()
        {
            List<string> changed = new List<string>();
            lock (m_documents)
            {
                foreach (string odmaid in new List<string>(m_documents.Keys))
                {
                    DateTime stamp = Stamp(odmaid);
                    if (stamp != m_documents[odmaid]) { m_documents[odmaid] = stamp; changed.Add(odmaid); }
                }
            }
            foreach (string odmaid in changed) if (DocumentChanged != null) DocumentChanged(this, new DocumentChangedEventArgs() { DocumentOdmaid = odmaid });
        }
    }
}
