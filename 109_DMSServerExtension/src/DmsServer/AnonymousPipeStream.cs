// An own class of the DMS server extension whose declaration was missing: the pipe through which a retrieved file
// streams to its client.
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;

namespace DMSServerExtension
{
    /// <summary>
    /// A one-way pipe: the extension writes a file into it, the client reads it from ClientStream. Connected is raised
    /// at the client's first read, Closed when the client closes its end (ClientSkipped: before the end of the file).
    /// </summary>
    public class AnonymousPipeStream : Stream
    {
        /// <summary>
        /// Each write becomes one entry, and reads take from the front. Every field below is read
        /// and changed only under m_sync, which is also the Monitor that readers wait on.
        /// </summary>
        private readonly Queue<byte[]> m_chunks = new Queue<byte[]>();
        private readonly object m_sync = new object();
        private bool m_writerClosed;
        private bool m_readerClosed;
        private bool m_connected;
        private bool m_endRead;

        /// <summary>
        /// The client end is created once here and returned by ClientStream.
        /// </summary>
        public AnonymousPipeStream()
        {
            ClientStream = new ClientEnd(this);
        }

        public event EventHandler Connected;
        public event EventHandler Closed;

        /// <summary>The end the client reads.</summary>
        public Stream ClientStream { get; }

        /// <summary>Whether the client closed its end before it read the whole file.</summary>
        public bool ClientSkipped { get; private set; }

        /// <summary>
        /// This object is only the writing end; reading goes through ClientStream.
        /// </summary>
        public override bool CanRead => false;
        public override bool CanSeek => false;
        public override bool CanWrite => true;
        public override long Length => throw new NotSupportedException();
        public override long Position { get => throw new NotSupportedException(); set => throw new NotSupportedException(); }

        /// <summary>
        /// Copies the bytes first, since the caller may reuse its buffer after Write returns, then
        /// queues them and wakes a waiting reader. Once the client has closed its end, writing
        /// throws IOException.
        /// </summary>
        public override void Write(byte[] buffer, int offset, int count)
        {
            byte[] chunk = new byte[count];
            Buffer.BlockCopy(buffer, offset, chunk, 0, count);
            lock (m_sync)
            {
                if (m_readerClosed)
                    throw new IOException("The client closed the pipe");
                m_chunks.Enqueue(chunk);
                Monitor.PulseAll(m_sync);
            }
        }

        public override void Flush()
        {
        }

        /// <summary>
        /// Marks the writer done and wakes readers, so a reader waiting on an empty queue returns 0
        /// instead of waiting for ever; chunks already queued can still be read.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            lock (m_sync)
            {
                m_writerClosed = true;
                Monitor.PulseAll(m_sync);
            }
            base.Dispose(disposing);
        }

        public override int Read(byte[] buffer, int offset, int count) => throw new NotSupportedException();
        public override long Seek(long offset, SeekOrigin origin) => throw new NotSupportedException();
        public override void SetLength(long value) => throw new NotSupportedException();

        /// <summary>
        /// Backs ClientStream.Read. The first call flags the pipe as connected under the lock and
        /// raises Connected after releasing it, so handlers don't run inside the lock.
        /// </summary>
        private int ReadClient(byte[] buffer, int offset, int count)
        {
            bool connecting = false;
            lock (m_sync)
            {
                if (!m_connected)
                    connecting = m_connected = true;
            }
            if (connecting)
                Connected?.Invoke(this, EventArgs.Empty);
            lock (m_sync)
            {
                // Waits until a chunk arrives or the writer closes.
                while (m_chunks.Count == 0 && !m_writerClosed)
                    Monitor.Wait(m_sync);
                // An empty queue with the writer closed is end of stream: returns 0 and records
                // that the client reached it, which CloseClient reads later.
                if (m_chunks.Count == 0)
                {
                    m_endRead = true;
                    return 0;
                }
                // At most one chunk is returned per call. If count is smaller than the chunk, the
                // unread tail is put back at the front: a 10-byte chunk read with count 4 returns
                // 4 bytes and leaves a 6-byte chunk ahead of the rest. Queue cannot insert at its
                // front, so it is rebuilt.
                byte[] chunk = m_chunks.Peek();
                int n = Math.Min(count, chunk.Length);
                Buffer.BlockCopy(chunk, 0, buffer, offset, n);
                m_chunks.Dequeue();
                if (n < chunk.Length)
                {
                    byte[] rest = new byte[chunk.Length - n];
                    Buffer.BlockCopy(chunk, n, rest, 0, rest.Length);
                    Queue<byte[]> remaining = new Queue<byte[]>(m_chunks);
                    m_chunks.Clear();
                    m_chunks.Enqueue(rest);
                    foreach (byte[] c in remaining)
                        m_chunks.Enqueue(c);
                }
                return n;
            }
        }

        /// <summary>
        /// Takes effect once; later calls return at once. ClientSkipped is true unless a read had
        /// already returned end of stream. Waiters are woken, later writes throw, and Closed is
        /// raised outside the lock.
        /// </summary>
        private void CloseClient()
        {
            lock (m_sync)
            {
                if (m_readerClosed)
                    return;
                m_readerClosed = true;
                ClientSkipped = !m_endRead;
                Monitor.PulseAll(m_sync);
            }
            Closed?.Invoke(this, EventArgs.Empty);
        }

        private class ClientEnd : Stream
        {
            private readonly AnonymousPipeStream m_pipe;

            public ClientEnd(AnonymousPipeStream pipe)
            {
                m_pipe = pipe;
            }

            public override bool CanRead => true;
            public override bool CanSeek => false;
            public override bool CanWrite => false;
            public override long Length => throw new NotSupportedException();
            public override long Position { get => throw new NotSupportedException(); set => throw new NotSupportedException(); }
            /// <summary>
            /// Each read goes to the pipe's ReadClient.
            /// </summary>
            public override int Read(byte[] buffer, int offset, int count) => m_pipe.ReadClient(buffer, offset, count);
            public override void Flush() { }
            public override long Seek(long offset, SeekOrigin origin) => throw new NotSupportedException();
            public override void SetLength(long value) => throw new NotSupportedException();
            public override void Write(byte[] buffer, int offset, int count) => throw new NotSupportedException();

            /// <summary>
            /// Closing this end closes the pipe's reading side; CloseClient ignores repeated calls.
            /// </summary>
            protected override void Dispose(bool disposing)
            {
                m_pipe.CloseClient();
                base.Dispose(disposing);
            }
        }
    }
}
