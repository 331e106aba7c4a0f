/*
 * Tracks one sheet set database opened through the ODMA client and controls when its document is
 * checked out (locked) or checked back in. Lock first refreshes the local copy and then locks the
 * document, while Unlock checks it in with automatic comments switched off for that call. When
 * SheetSetMgr.EnableOnDemandCheckout is set, a polling thread refreshes the local copy while the
 * document is unlocked, and ScheduleUnlock starts a thread that checks it in after
 * SheetSetMgr.UnlockTime seconds without activity. All three paths share the lock flag, the
 * timestamps and DoNotLockDocumentOnWriteAccess, and they serialize on lock(this). Each
 * set-to-true of DoNotLockDocumentOnWriteAccess around an ODMA call or file probe is restored to
 * the saved value afterwards.
 */
using System;
using System.Collections;
using System.Text;
using System.Threading;
using System.IO;
using System.Runtime;
using Interop.ACSMCOMPONENTS19Lib;

namespace ODMAManagedArx
{
    /// <summary>
    /// SheetSetDBDescriptor
    /// </summary>
    public class SheetSetDBDescriptor
    {
        internal bool DoNotLockDocumentOnWriteAccess; // prevents AcSmLock_Write to check-out the database document
        internal string FileName;
        internal string LogingName;
        internal string ID;
        internal int dbCookies;
        public int sheetCookies;
        public IntPtr dbDocumentID;
        internal AcSmDatabase Database;
        internal string PWMoniker; // ODMA server displayname
        internal bool ReadOnly; // ODMA readonly
        /// <summary>
        /// Document handles that CloseUsedDocuments closes silently and then clears.
        /// </summary>
        public ArrayList usedDocumentIDs;
        // Lock variables:
        private DateTime m_UnlockScheduledTime = DateTime.MinValue;
        /// <summary>
        /// Time of the last successful refresh or check-in, which the polling thread uses to skip a
        /// poll that would come too soon.
        /// </summary>
        private DateTime m_LastUpdateTime = DateTime.MinValue;
        private bool m_locked;
        private bool m_KeepLocked;
        /// <summary>
        /// True while an unlock thread is expected to check the document in; UnlockThread clears it
        /// only after a successful Unlock.
        /// </summary>
        private bool UnlockScheduled = false;
        private Thread m_UnlockThread;
        private Thread m_UpdateThread;
        private bool m_isLockedByApplication;

        public SheetSetDBDescriptor(AcSmDatabase db, bool readOnly, string fileName)
        {
            Database = db;
            ID = Database.GetObjectId().GetHandle();
            usedDocumentIDs = new ArrayList();
            FileName = fileName;
            DoNotLockDocumentOnWriteAccess = true;// no need to lock in this stage, when assigned first time.
            // A writable database is treated as already checked out at construction, so the first
            // Lock call skips the ODMA lock; a read-only one starts unlocked and can never be
            // locked.
            m_locked = !readOnly;
            ReadOnly = readOnly;
            LogingName = FileName + "(" + dbDocumentID + ")";
            if (SheetSetMgr.EnableOnDemandCheckout)
            {
                // The polling thread runs until CloseUsedDocuments aborts it.
                m_UpdateThread = new Thread(new ThreadStart(UpdateThread));
                m_UpdateThread.Start();
            }
        }

        /// <summary>
        /// CloseUsedDocuments
        /// </summary>

        internal void CloseUsedDocuments()
        {
            foreach (IntPtr iDoc in usedDocumentIDs)
            {
                odmaClient.documentCloseSilent(iDoc);
            }
            usedDocumentIDs.Clear();
            if (m_UnlockThread != null)
            {
                // The worker threads are stopped before the final unlock, so they cannot race with
                // it.
                m_UnlockThread.Abort();
            }
            if (m_UpdateThread != null)
            {
                m_UpdateThread.Abort();
            }
            // The document is checked in here only if a scheduled unlock was still pending; a lock
            // kept without a schedule stays in place.
            if (IsLocked && UnlockScheduled)
            {
                Unlock();
            }

        }

        /// <summary>
        /// IsLocked
        /// </summary>

        internal bool IsLocked
        {
            get { return m_locked; }
        }

        /// <summary>
        /// KeepLocked
        /// </summary>
        public bool KeepLocked
        {
            get
            {
                return m_KeepLocked;
            }
            set
            {
                // Resetting the reference time means that an unlock counts its inactivity from
                // this change. Clearing the flag schedules a short-period unlock, so the check-in
                // follows sooner than a full UnlockTime.
                m_KeepLocked = value;
                m_UnlockScheduledTime = DateTime.Now;
                if (m_KeepLocked)
                {
                    odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "SSM# Lock keept for sheet set:" + LogingName);
                }
                else
                {
                    odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "SSM# Lock released for sheet set:" + LogingName);
                    ScheduleUnlock(true);
                }
            }
        }

        /// <summary>
        /// Lock
        /// </summary>
        /// <returns></returns>

        public bool Lock()
        {
            return Lock(true);
        }

        /// <summary>
        /// LockFromCreateFile
        /// </summary>
        /// <returns></returns>
        public bool LockFromCreateFile()
        {
            // While the flag is set, a create-file request reports success without taking the
            // lock.
            if (DoNotLockDocumentOnWriteAccess)
            {
                return true;
            }
            else
            {
                return Lock();
            }
        }

        /// <summary>
        /// Lock
        /// </summary>
        /// <param name="scheduleUnlock"></param>
        /// <returns></returns>
        public bool Lock(bool scheduleUnlock)
        {
            // Read-only sets are never locked, and in that case no unlock is scheduled either.
            if (ReadOnly)
            {
                return false;
            }
            // If the document is already locked, the ODMA calls are skipped and only the unlock
            // timer is pushed back.
            if (!IsLocked)
            {
                lock (this)
                {
                    bool doNotlockOriginal = DoNotLockDocumentOnWriteAccess; // preserve the original value					
                    // The flag stays true for the duration of the refresh and lock calls and is
                    // then restored to the value saved above.
                    DoNotLockDocumentOnWriteAccess = true;
                    StringBuilder userDefinedPropertyName = new StringBuilder(255);
                    StringBuilder value = new StringBuilder(255);
                    // The local copy is refreshed before checkout; if the ID lookup fails, the
                    // refresh is skipped, but the lock is still attempted.
                    if (odmaClient.ErrorCodes.ODMACL_Success == (odmaClient.ErrorCodes)odmaClient.documentGetIDAndPath(dbDocumentID, userDefinedPropertyName, userDefinedPropertyName.Capacity, value, value.Capacity))
                    {
                        // update local copy:
                        odmaClient.DocumentUpdateLocalCopy(userDefinedPropertyName.ToString(), value, true);
                    }

                    m_locked = (odmaClient.ErrorCodes.ODMACL_Success == odmaClient.documentLock(dbDocumentID, 16));
                    DoNotLockDocumentOnWriteAccess = doNotlockOriginal;
                    if (m_locked)
                    {
                        odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "SSM# Locked sheet set:" + LogingName);
                    }
                    else
                    {
                        odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_WARNING, "SSM# Not able to lock sheet set:" + LogingName);
                    }
                }
            }
            // The timer is rescheduled even when locking failed.
            if (scheduleUnlock)
            {
                ScheduleUnlock();
            }
            return m_locked;
        }

        /// <summary>
        /// Unlock
        /// </summary>
        /// <returns></returns>

        public bool Unlock()
        {
            // A lock held with KeepLocked is not released; the method then returns false because
            // m_locked is still true.
            if (IsLocked && !KeepLocked)
            {
                lock (this)
                {
                    // The lock state is checked again under the monitor, because another thread
                    // may have checked the document in between the two checks.
                    if (!IsLocked)
                    {
                        return !m_locked;
                    }
                    // Turn off auto comment for checkIn:
                    odmaClient.documentSetInfo(dbDocumentID, 5, "ODM_PW_USE_COMMENTS=OFF");
                    bool dnl = DoNotLockDocumentOnWriteAccess;
                    DoNotLockDocumentOnWriteAccess = true;
                    // If check-in fails, m_locked stays true and the method returns false, which
                    // lets UnlockThread try again on its next cycle.
                    if (odmaClient.ErrorCodes.ODMACL_Success == (odmaClient.ErrorCodes)odmaClient.documentUnlock(dbDocumentID, odmaClient.OdmaClientDocumentCloseType.Checkin, 16))
                    {
                        m_locked = false;
                        odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "SSM# Sheet set unlocked:" + LogingName);
                    }
                    DoNotLockDocumentOnWriteAccess = dnl;
                    odmaClient.documentSetInfo(dbDocumentID, 5, "ODM_PW_USE_COMMENTS=ON");
                    // Recording the check-in time makes the polling thread wait a full
                    // CheckUpdateTime before its next refresh.
                    m_LastUpdateTime = DateTime.Now;
                }
            }
            return !m_locked;
        }

        /// <summary>
        /// ScheduleUnlock
        /// </summary>
        /// <param name="shortPeriod"></param>

        public void ScheduleUnlock(bool shortPeriod = false)
        {
            // Without on-demand checkout, no unlock is ever scheduled and
            // DoNotLockDocumentOnWriteAccess is left unchanged.
            if (!SheetSetMgr.EnableOnDemandCheckout)
            {
                return;
            }
            m_UnlockScheduledTime = DateTime.Now;
            if (shortPeriod)
            {
                // This moves the reference time back by three quarters of UnlockTime. For example,
                // with UnlockTime 60 the time is set 45 s in the past, so an unlock thread that is
                // already running checks the document in at its first wake-up more than 15 s from
                // now.
                m_UnlockScheduledTime = DateTime.Now - TimeSpan.FromSeconds(SheetSetMgr.UnlockTime * 0.75);
            }
            // If an unlock thread is already waiting, moving the reference time above is enough
            // and no second thread is started.
            if (UnlockScheduled && m_UnlockThread != null && m_UnlockThread.IsAlive)
            {
                odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "SSM# Unlock re-scheduled for sheet set:" + LogingName);
                return;
            }
            if (m_UnlockThread == null || !m_UnlockThread.IsAlive)
            {
                m_UnlockThread = new Thread(new ThreadStart(UnlockThread));
                UnlockScheduled = true;
                m_UnlockThread.Start();
                odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "SSM# Unlock scheduled for sheet set:" + LogingName);
            }
            // Clearing the flag lets later write access lock the document and allows UnlockThread
            // to unlock.
            DoNotLockDocumentOnWriteAccess = false;
        }

        /// <summary>
        /// StopCheckInThread
        /// </summary>
        internal void StopCheckInThread()
        {
            if (m_UnlockThread != null)
            {
                m_UnlockThread.Abort();
            }
            // With the flag cleared and the thread stopped, the next ScheduleUnlock starts a fresh
            // thread.
            UnlockScheduled = false;
            odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "SSM# Unlock un-scheduled for sheet set:" + LogingName);
        }

        /// <summary>
        /// UnlockThread
        /// </summary>

        private void UnlockThread()
        {
            try
            {
                TimeSpan UnlockSpan = TimeSpan.FromSeconds(SheetSetMgr.UnlockTime);
                TimeSpan MaxWaitSpan = new TimeSpan(0, 15, 0);
                do
                {
                    Thread.Sleep(UnlockSpan);
                    // An unlock happens only after UnlockTime of inactivity, and only if AutoCAD
                    // is not holding the file open for writing, the flag is clear and KeepLocked
                    // is off.
                    if (DateTime.Now - m_UnlockScheduledTime > UnlockSpan && !IsLockedByApplication && !DoNotLockDocumentOnWriteAccess && !KeepLocked)
                    {
                        // do unlock if allowed
                        if (Unlock())
                        {
                            UnlockScheduled = false;
                        }
                    }
                } while (DateTime.Now - m_UnlockScheduledTime < MaxWaitSpan && File.Exists(FileName) && IsLocked); // do while failure and file exists

                // The loop also ends after 15 minutes from the reference time or when the file no
                // longer exists. If the document is still scheduled at that point, the failure is
                // logged.
                if (UnlockScheduled)
                {
                    odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_ERROR, "SSM# Scheduled unlock failed for sheet set:" + LogingName);
                }
            }
            catch (ThreadAbortException )
            {
                // do not write log
            }
        }

        /// <summary>
        /// UpdateLocalCopy
        /// </summary>
        /// <returns></returns>

        public bool UpdateLocalCopy()
        {
            // While the document is checked out, the local file is the working copy, so no refresh
            // is done and success is reported.
            if (IsLocked)
            {
                return true;
            }
            // Success requires both the ID lookup and the local-copy update to succeed; only then
            // is the refresh time recorded.
            lock (this)
            {
                odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "SSM# Updating sheet set:" + LogingName);
                StringBuilder userDefinedProperty = new StringBuilder(255);
                StringBuilder value = new StringBuilder(255);
                if (odmaClient.ErrorCodes.ODMACL_Success == (odmaClient.ErrorCodes)odmaClient.documentGetIDAndPath(
                    dbDocumentID, userDefinedProperty, userDefinedProperty.Capacity, value, value.Capacity) && odmaClient.ErrorCodes.ODMACL_Success == (odmaClient.ErrorCodes)odmaClient.DocumentUpdateLocalCopy(userDefinedProperty.ToString(), value, true))
                {
                    m_LastUpdateTime = DateTime.Now;
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// UpdateThread
        /// </summary>

        private void UpdateThread()
        {
            try
            {
                TimeSpan UpdateSpan = TimeSpan.FromSeconds(SheetSetMgr.CheckUpdateTime);
                while (true)
                {
                    Thread.Sleep(UpdateSpan);
                    if (!IsLocked)
                    {
                        lock (this)
                        {
                            // The lock state and the time since the last refresh are checked again
                            // under the monitor, so a poll is skipped if a lock or an update
                            // happened while the thread slept. The nested lock(this) in
                            // UpdateLocalCopy re-enters the same monitor.
                            if (IsLocked) continue;
                            if (DateTime.Now - m_LastUpdateTime < UpdateSpan) continue;
                            bool dnl = DoNotLockDocumentOnWriteAccess;
                            DoNotLockDocumentOnWriteAccess = true; // Do not lock here! 
                            odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "SSM# Polling for sheet set:" + LogingName);
                            if (UpdateLocalCopy())
                            {
                                odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "SSM# Changed sheet set is updated:" + LogingName);
                            }
                            else
                            {
                                odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_ERROR, "SSM# Failed to update sheet set:" + LogingName);
                            }
                            DoNotLockDocumentOnWriteAccess = dnl;
                            // The time is stamped even after a failed refresh, so the next attempt
                            // waits a full interval.
                            m_LastUpdateTime = DateTime.Now;
                        }
                    }
                }
            }
            catch (ThreadAbortException )
            {
                // do not write log
            }
        }

        /// <summary>
        /// IsLockedByApplication
        /// </summary>
        internal bool IsLockedByApplication
        {
            get
            {
                // A flag set by the application overrides the file probe.
                if (m_isLockedByApplication)
                {
                    return true;
                }
                lock (this)
                {
                    bool dnl = DoNotLockDocumentOnWriteAccess;
                    DoNotLockDocumentOnWriteAccess = true;
                    try
                    {
                        // Opening the file for exclusive write succeeds only if no other handle
                        // holds it. Any exception, including one for a missing file, makes the
                        // property report true.
                        FileStream fs = File.Open(FileName, FileMode.Open, FileAccess.Write, FileShare.None);
                        fs.Close();
                        DoNotLockDocumentOnWriteAccess = dnl;
                        return false;
                    }
                    catch { /* file is locked back to AutoCAD */ }
                    DoNotLockDocumentOnWriteAccess = dnl;
                }
                return true;
            }
            set
            {
                m_isLockedByApplication = value;
            }
        }
    }
}
