/*
 * Exposes the files of a transfer as pipe streams that a consumer reads on demand. SetDescriptor
 * creates one AnonymousPipeStream per file, records its index in m_pendingFiles and attaches the
 * client end to the instance as a StreamBackedDescriptor. When a consumer connects,
 * StreamConnected hands the stream and index to the shared StreamSetThread, which calls Process.
 * When a pipe closes, StreamClosed reports skipped files, drops the entry and asks the thread to
 * remove the accessor once nothing is pending. Both handlers lock on the accessor.
 */
using System;
using System.Collections.Generic;
using System.IO;


using Bentley.EC.Persistence;
using Bentley.EC.Persistence.FileSystemResource;
using Bentley.EC.Persistence.Operations;

using Bentley.ECSystem;
using Bentley.ECSystem.Operations;
using Bentley.ECSystem.Repository;

using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;


using Bentley.ECOM.ProjectWiseProvider;


namespace DMSServerExtension
{
  // This class implements an accessor for the StreamSet which holds the
  //  delegates to be called to get the stream and filename for each file
  //  to be transfered.
  public partial class StreamSetAccessor : CheckoutLocationAccessor
  {
    unsafe void* m_streamSet;
    IExecutionStatusController m_delayedExceptionHandler;
    bool m_disposed = false;

    /// <summary>
    /// Maps each open pipe to the file index it serves; an entry stays until its pipe closes.
    /// </summary>
    Dictionary<AnonymousPipeStream, int> m_pendingFiles;
    StreamSetThread m_thread;

    public override bool IsComplete ()
    {
      // Also true before any descriptor has been set.
      return 0 == m_pendingFiles.Count;
    }


    /// <summary>
    /// Sets the file name and stream delegates
    /// </summary>
    protected override unsafe void SetDescriptor (RepositoryConnection connection, FileResourceManager ResourceManager, IECInstance instance, int index, string fileName, DateTime lastUpdateTimeAtDownload, bool setAsSynchronized)
    {
      AnonymousPipeStream sender = new AnonymousPipeStream ();

      sender.Connected += new EventHandler (StreamConnected);
      sender.Closed += new EventHandler (StreamClosed);

      m_pendingFiles.Add (sender, index);
      Stream receiver = sender.ClientStream;

      // Passed unchanged to the descriptor when the instance has no Size value; otherwise the
      // value is cast straight to long.
      long size = long.MinValue;
      IECPropertyValue sizeValue = instance ["Size"];

      if (null != sizeValue && !sizeValue.IsNull)
      {
        size = (long) sizeValue.NativeValue;
      }

      // set stream delegates
      StreamBackedDescriptor bd = new StreamBackedDescriptor (receiver, fileName, size, lastUpdateTimeAtDownload);
      Bentley.Collections.NamedValueAccessor<StreamBackedDescriptor, StreamBackedDescriptor>.SetIn (instance.ExtendedDataValueSetter, bd);
    }

    void StreamConnected (object sender, EventArgs e)
    {
      using (new DmsUtility.@lock (this))
      {
        if (this.m_disposed)
        {
          // Events after disposal throw here, and the disposal message reports a timeout.
          throw new ObjectDisposedException ("File operation has timed out");
        }

        AnonymousPipeStream stream = sender as AnonymousPipeStream;
        if (!m_pendingFiles.ContainsKey (stream))
        {
          // A connect for a pipe no longer pending means it was already closed and removed.
          throw new InvalidOperationException ("File stream was closed");
        }

        int index = m_pendingFiles [stream];
        m_thread.BeginTransfer (this, index, stream);
      }
    }

    void StreamClosed (object sender, EventArgs e)
    {
      using (new DmsUtility.@lock (this))
      {
        if (this.m_disposed)
        {
          throw new ObjectDisposedException ("File operation has timed out");
        }

        AnonymousPipeStream stream = sender as AnonymousPipeStream;
        if (stream.ClientSkipped)
        {
          // A skip is reported under the file's index before the entry is removed, since the index
          // is only in the map.
          Skip (m_pendingFiles [stream]);
        }
        m_pendingFiles.Remove (stream);

        if (IsComplete ())
        {
          // When the last pipe closes, the thread may remove this accessor, and it stops once no
          // sets remain.
          m_thread.Remove (this);
        }
      }
    }

    /// <summary>
    /// Each branch runs its release step in try and calls the base Dispose with the same flag in
    /// finally, so the base class is disposed even if releasing throws.
    /// </summary>
    unsafe protected override void Dispose (bool disposing)
    {
      if (disposing)
      {
        // Releases managed resources

        try
        {
          ReleaseManagedResources ();
        }
        finally
        {
          base.Dispose (true);
        }
      }
      else
      {
        // Releases unmanaged resources

        try
        {
          ReleaseUnmanagedResources ();
        }
        finally
        {
          base.Dispose (false);
        }
      }
    }
  }

}
