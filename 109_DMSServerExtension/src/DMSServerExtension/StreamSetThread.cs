/*
 * Runs one background thread that transfers files for any number of registered StreamSetAccessors,
 * one file at a time. Accessors are registered, then Start drops and disposes sets that are
 * already complete and starts the thread only if some remain. BeginTransfer puts a request in the
 * current slot or queues it if the slot is taken. The thread wakes on the AutoResetEvent, takes
 * the current request, promotes the next queued one and signals itself again, then calls Process
 * outside the lock. It ends on Stop, when Remove leaves no sets, on a wait timeout, or on an
 * exception.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.IO;

using Bentley.ECSystem.Logging;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.Instance;

using Bentley.ECOM.ProjectWiseProvider;


namespace DMSServerExtension
{
  public class StreamSetThread
  {
    IExecutionStatusController m_delayedExceptionHandler;

    bool m_finished;
    /// <summary>
    /// Auto-reset, so each Set wakes at most one wait; the thread sets it again itself when more
    /// work is queued.
    /// </summary>
    AutoResetEvent m_waitHandle;

    StreamSetAccessor m_currentStreamSet;
    /// <summary>
    /// Holds -1 while no request is current.
    /// </summary>
    int m_currentIndex;
    Stream m_currentStream;

    List<StreamSetAccessor> m_streamSets;
    Queue<KeyValuePair<StreamSetAccessor, KeyValuePair<int, Stream>>> m_pending = new Queue<KeyValuePair<StreamSetAccessor, KeyValuePair<int, Stream>>> ();

    public StreamSetThread (IExecutionStatusController delayedExceptionHandler)
    {
      m_delayedExceptionHandler = delayedExceptionHandler;
      m_finished = false;
      m_waitHandle = new AutoResetEvent (false);
      m_streamSets = new List<StreamSetAccessor> ();
    }

    /// <summary>
    /// Each wait for a signal is bounded by timeout separately, so the limit applies to every gap
    /// between transfers, not to the whole run.
    /// </summary>
    public void Start (TimeSpan timeout)
    {
      RemoveCompletedSets ();
      if (0 != m_streamSets.Count)
      {
        Thread thread = new Thread (ThreadProc);
        thread.Start (timeout);
      }
    }

    public void Stop ()
    {
      m_finished = true;
      m_waitHandle.Set ();
    }

    /// <summary>
    /// Unlike Remove and BeginTransfer, this takes no lock.
    /// </summary>
    public void Register (StreamSetAccessor accessor)
    {
      m_streamSets.Add (accessor);
    }

    /// <summary>
    /// The accessor argument is not used: every set that reports complete is disposed and removed.
    /// </summary>
    public void Remove (StreamSetAccessor accessor)
    {
      using (new DmsUtility.@lock (this))
      {
        RemoveCompletedSets ();
        if (0 == m_streamSets.Count)
        {
          m_finished = true;
          m_waitHandle.Set ();
        }
      }
    }

    public void BeginTransfer (StreamSetAccessor accessor, int index, Stream stream)
    {
      using (new DmsUtility.@lock (this))
      {
        // While one request is current, later ones wait in FIFO order.
        if (null != m_currentStreamSet)
        {
          m_pending.Enqueue (new KeyValuePair<StreamSetAccessor, KeyValuePair<int, Stream>> (accessor, new KeyValuePair<int, Stream> (index, stream)));
          return;
        }
        m_currentStreamSet = accessor;
        m_currentIndex = index;
        m_currentStream = stream;
        m_waitHandle.Set ();
      }
    }


    private void ThreadProc (object data)
    {
      try
      {
        TimeSpan timeout = (TimeSpan)data;
        while (!m_finished)
        {
          // On timeout the error goes to the status controller if there is one, and the thread
          // exits without processing anything more.
          if (!m_waitHandle.WaitOne (timeout))
          {
            Log.Logger.error ("Timed out while waiting to send file data");
            if (null != m_delayedExceptionHandler)
            {
              m_delayedExceptionHandler.ReportError (new InvalidOperationException ("File operation has timed out"));
            }
            break;
          }
          // Checked again after waking, so the Set from Stop or Remove ends the loop instead of
          // processing an empty slot.
          if (m_finished)
          {
            break;
          }

          StreamSetAccessor accessor;
          Stream stream;
          int index = -1;
          using (new DmsUtility.@lock (this))
          {
            accessor = m_currentStreamSet;
            m_currentStreamSet = null;
            stream = m_currentStream;
            m_currentStream = null;
            index = m_currentIndex;
            m_currentIndex = -1;
            if (0 != m_pending.Count)
            {
              KeyValuePair<StreamSetAccessor, KeyValuePair<int, Stream>> next = m_pending.Dequeue ();
              m_currentStreamSet = next.Key;
              m_currentIndex = next.Value.Key;
              m_currentStream = next.Value.Value;
              // Signals itself so the next loop picks up the promoted request without waiting for
              // another BeginTransfer.
              m_waitHandle.Set ();
            }
          }
          // Called outside the lock, so other threads can queue requests while a file is being
          // processed.
          accessor.Process (index, stream);
        }
      }
      catch (Exception e)
      {
        // Any exception, including one from Process, is logged and ends the thread.
        LoggerManager.LogErrorAndAssert (Log.Logger, e);
      }
    }


    void RemoveCompletedSets ()
    {
      // Removals are collected first because removing from m_streamSets while enumerating it would
      // invalidate the enumerator.
      List<StreamSetAccessor> toRemove = new List<StreamSetAccessor> ();
      foreach (StreamSetAccessor accessor in m_streamSets)
      {
        if (accessor.IsComplete ())
        {
          toRemove.Add (accessor);
        }
      }
      foreach (StreamSetAccessor accessor in toRemove)
      {
        accessor.Dispose ();
        m_streamSets.Remove (accessor);
      }
    }
  }
}
