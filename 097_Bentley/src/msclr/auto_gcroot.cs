using System;
using System.Collections.Generic;
using Bentley.ProjectWise.Logging.Managed;

namespace msclr
{
    /// <summary>
    /// Owns an enumerator over expected log entries and disposes it when done.
    /// </summary>
    internal class ExpectedEntryEnumeratorHandle : IDisposable
    {
        private IEnumerator<MockLogProvider.ExpectedLogEntry> m_handle;

        // save handle passed
        public ExpectedEntryEnumeratorHandle(IEnumerator<MockLogProvider.ExpectedLogEntry> _ptr)
        {
            m_handle = _ptr;
        }

        // returns the managed handle
        public IEnumerator<MockLogProvider.ExpectedLogEntry> op_MemberSelection()
        {
            return m_handle;
        }

        private void DisposeHandle()
        {
            IEnumerator<MockLogProvider.ExpectedLogEntry> handle = m_handle;
            if (handle != null)
            {
                handle.Dispose();
            }
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                DisposeHandle();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }

    /// <summary>
    /// Owns an enumerator over recorded log entries and disposes it when done.
    /// </summary>
    internal class LogEntryEnumeratorHandle : IDisposable
    {
        private IEnumerator<MockLogProvider.LogEntry> m_handle;

        // save handle passed
        public LogEntryEnumeratorHandle(IEnumerator<MockLogProvider.LogEntry> _ptr)
        {
            m_handle = _ptr;
        }

        // returns the managed handle
        public IEnumerator<MockLogProvider.LogEntry> op_MemberSelection()
        {
            return m_handle;
        }

        private void DisposeHandle()
        {
            IEnumerator<MockLogProvider.LogEntry> handle = m_handle;
            if (handle != null)
            {
                handle.Dispose();
            }
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                DisposeHandle();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
