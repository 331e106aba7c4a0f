// The half of StreamSetAccessor whose bodies were native: the documents of a streamed retrieval (a check-out location
// set of the DMS server API) and the transfer of one document's file into the pipe its client reads.
using System;
using System.Collections.Generic;
using System.IO;
using DmsUtility;

namespace DMSServerExtension
{
    public partial class StreamSetAccessor
    {
        /// <summary>Takes over a set of the documents to stream; the transfer thread sends each when its client connects.</summary>
        public unsafe StreamSetAccessor(DMSSession dmsSession, void* streamSet, IExecutionStatusController delayedExceptionHandler, StreamSetThread thread)
            : base(dmsSession)
        {
            m_streamSet = streamSet;
            m_delayedExceptionHandler = delayedExceptionHandler;
            m_pendingFiles = new Dictionary<AnonymousPipeStream, int>();
            m_thread = thread;
            m_thread.Register(this);
        }

        public override unsafe int GetCount() => Module1.dmsChklSetGetCount(m_streamSet);
        public override unsafe int GetProjectId(int row) => Module1.dmsChklSetGetProjectId(m_streamSet, row);
        public override unsafe int GetDocumentId(int row) => Module1.dmsChklSetGetDocumentId(m_streamSet, row);
        public override unsafe int GetCheckOutType(int row) => Module1.dmsChklSetGetCheckOutType(m_streamSet, row);
        public override unsafe _GUID* GetDocumentGuid(int row) => Module1.dmsChklSetGetDocumentGuid(m_streamSet, row);
        public override unsafe char* GetLocalFileName(int row) => Module1.dmsChklSetGetLocalFileName(m_streamSet, row);
        public override unsafe char* GetLocalDirectory(int row) => Module1.dmsChklSetGetLocalDirectory(m_streamSet, row);

        /// <summary>Writes the file of the set's document at index into the stream, then closes the stream.</summary>
        public unsafe void Process(int index, Stream stream)
        {
            try
            {
                char[] path = new char[4096];
                fixed (char* buffer = path)
                {
                    if (0 == Module1.aaApi_GetDocumentStoragePath(GetProjectId(index), GetDocumentId(index), buffer, path.Length))
                        throw new FileNotFoundException("The document's file is not in the data source");
                    using (FileStream file = File.OpenRead(new string(buffer)))
                        file.CopyTo(stream);
                }
            }
            catch (Exception e)
            {
                Log.Logger.error(e.ToString());
                if (null != m_delayedExceptionHandler)
                    m_delayedExceptionHandler.ReportError(e);
            }
            finally
            {
                stream.Dispose();
            }
        }

        /// <summary>Ends the pipes whose clients never connected.</summary>
        private void ReleaseManagedResources()
        {
            using (new @lock(this))
            {
                foreach (AnonymousPipeStream pipe in new List<AnonymousPipeStream>(m_pendingFiles.Keys))
                    pipe.Dispose();
                m_pendingFiles.Clear();
                m_disposed = true;
            }
            ReleaseUnmanagedResources();
        }

        /// <summary>Frees the native set.</summary>
        private unsafe void ReleaseUnmanagedResources()
        {
            if (null != m_streamSet)
                Module1.dmsChklSetFree(m_streamSet);
            m_streamSet = null;
        }
    }
}
