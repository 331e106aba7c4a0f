/*
 * Links AutoCAD sheet-set databases to the ODMA document client. sessionFileManager registers a
 * sheet set's document with the session file manager. SessionFileManagerPallete shows that
 * manager's control in a palette set through two commands. SheetSetDBDescriptor tracks one open
 * sheet-set database and its write lock through NativeMethods. When on-demand checkout is enabled,
 * it runs a background thread that unlocks after a countdown and another that refreshes the local
 * copy while unlocked. These threads and callers share m_locked, the timestamps and the
 * DoNotLockDocumentOnWriteAccess flag under lock(this).
 */
using System.Text;
using static ODMAManagedArx.odmaClient;
using Autodesk.AutoCAD.PlottingServices;
using Autodesk.AutoCAD.DatabaseServices;
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using SessionFileMgr;
using Interop.ACSMCOMPONENTS24_1Lib;

namespace ODMAManagedArx 
{
    class sessionFileManager
    {
        /// <summary>
        /// Resolves the descriptor's native handle to an ODMA id and path, then looks up the
        /// manager's Guid for that id. When it is known, two entries are added: "DST" with the
        /// sheet-set name and "ACAD" with "0". A failed lookup skips silently, and any exception is
        /// logged, not rethrown.
        /// </summary>
        public static void addDocument(SheetSetDBDescriptor descr)
        {
            try
            {
                ISessionFileMgr sfm = (ISessionFileMgr)SFMFactory.getSFMnet();
                // Capacities are passed with the buffers so the native side writes at most 255
                // characters.
                StringBuilder strDocID = new StringBuilder(255);
                StringBuilder strDocPath = new StringBuilder(255);

                if (NativeMethods.documentGetIDAndPath(descr.dbDocumentID, strDocID, strDocID.Capacity, strDocPath, strDocPath.Capacity) == ErrorCodes.ODMACL_Success)
                {
                    Guid guidDocID = sfm.GetDocumentId("ODMA", strDocID.ToString());
                    // Guid.Empty means the manager does not know this document, so nothing is
                    // registered.
                    if (guidDocID != Guid.Empty)
                    {
                        sfm.AddManagedDocument(ref guidDocID, "DST", descr.Database.GetSheetSet().GetName());
                        sfm.AddManagedDocument(ref guidDocID, "ACAD", "0");
                    }
                }
            }
            catch (Exception ex)
            {
                NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_ERROR, "Add DST document to SFM exception:" + ex.Message);
            }
        }
    }
    
    public class SessionFileManagerPallete
    {
        /// <summary>
        /// One palette set shared by both commands; built on the first call to Sfm and reused
        /// afterwards.
        /// </summary>
        public static Autodesk.AutoCAD.Windows.PaletteSet ps = null;

        private static SessionFileManagerPallete Instance = new SessionFileManagerPallete();
        
        [Autodesk.AutoCAD.Runtime.CommandMethod("dmssessionfilemanager")]
        public static void dmssessionfilemanager()
        {
            Sfm();
        }

        [Autodesk.AutoCAD.Runtime.CommandMethod("sfm")]
        public static void Sfm()
        {
            // While DMS is disabled the command does nothing, not even hide a palette that is
            // already shown.
            if (NativeMethods.GetDmsEnabled() == false) return;

            if (ps == null)
            {
                //create the PaletteSet
                ps = new Autodesk.AutoCAD.Windows.PaletteSet("dmssessionfilemanager", new Guid("1C38113B-4180-4d8d-9869-0B1B7FF21E2A"));

                //Handle the Save
                ps.Save += new Autodesk.AutoCAD.Windows.PalettePersistEventHandler(ps_Save);

                //Show the palette name as title, the properties menu, the auto hide and the close buttons
                ps.Style = Autodesk.AutoCAD.Windows.PaletteSetStyles.UsePaletteNameAsTitleForSingle |
                            Autodesk.AutoCAD.Windows.PaletteSetStyles.ShowPropertiesMenu |
                            Autodesk.AutoCAD.Windows.PaletteSetStyles.ShowAutoHideButton |
                            Autodesk.AutoCAD.Windows.PaletteSetStyles.ShowCloseButton;

                //Set a minimum size on the PaletteSet
                ps.MinimumSize = new System.Drawing.Size(300,300);
                ps.Name = SFMFactory.getSFMnet().GetName();
                var c = SFMFactory.getSFMnet();
                // The session file manager object must be a WinForms Control; the cast throws
                // otherwise.
                Control myControl = (Control)c;
                myControl.Dock = DockStyle.Fill;
                ps.Add(myControl.Text, myControl);
             
            }
            // Toggle visibility
            ps.Visible = !ps.Visible;
        }
        static void ps_Save(object sender, Autodesk.AutoCAD.Windows.PalettePersistEventArgs e)
        {
            // Writes whether the palette was visible to the global user configuration under
            // "showsessionfilemanager".
            Autodesk.AutoCAD.ApplicationServices.Core.Application.UserConfigurationManager.OpenGlobalSection().WriteProperty("showsessionfilemanager", ps.Visible);
        }
    }
    public class SheetSetDBDescriptor
    {
        /// <summary>
        /// The same mode value is passed to documentLock and documentUnlock.
        /// </summary>
        private const int LockModeWrite = 16;
        private const int DocumentInfoProperty = 5;

        /// <summary>
        /// Starts true and is cleared by ScheduleUnlock. While it is true, LockFromCreateFile
        /// returns without locking and UnlockThread will not unlock. Native lock, unlock and
        /// refresh calls force it true and restore the saved value afterward.
        /// </summary>
        internal bool DoNotLockDocumentOnWriteAccess;
        internal string FileName;
        internal string LogingName;
        internal string ID;
        internal int dbCookies;
        public int sheetCookies;
        /// <summary>
        /// Native document handle used by every NativeMethods call here; it is assigned outside the
        /// constructor.
        /// </summary>
        internal IntPtr dbDocumentID;
        internal AcSmDatabase Database;
        internal string PWMoniker;
        internal bool ReadOnly;
        /// <summary>
        /// Boxed IntPtr handles that CloseUsedDocuments closes silently and then clears.
        /// </summary>
        public System.Collections.ArrayList usedDocumentIDs;
        private bool m_locked;
        private bool m_KeepLocked;
        /// <summary>
        /// Start of the unlock countdown; KeepLocked and ScheduleUnlock reset it, and UnlockThread
        /// measures elapsed time from it.
        /// </summary>
        private DateTime m_UnlockScheduledTime = DateTime.MinValue;
        /// <summary>
        /// Last refresh or unlock attempt; UpdateThread skips polling within CheckUpdateTime of
        /// this moment.
        /// </summary>
        private DateTime m_LastUpdateTime = DateTime.MinValue;
        private bool UnlockScheduled;
        private System.Threading.Thread m_UnlockThread;
        private System.Threading.Thread m_UpdateThread;
        private bool m_isLockedByApplication;

        /// <summary>
        /// A writable database starts out counted as locked (m_locked = !readOnly). A read-only one
        /// starts unlocked and Lock refuses it. The update thread starts only when on-demand
        /// checkout is enabled.
        /// </summary>
        public SheetSetDBDescriptor(AcSmDatabase db, bool readOnly, string fileName)
        {
            Database = db;
            ID = Database.GetObjectId().GetHandle();
            usedDocumentIDs = new System.Collections.ArrayList();
            FileName = fileName;
            DoNotLockDocumentOnWriteAccess = true;
            m_locked = !readOnly;
            ReadOnly = readOnly;
            LogingName = FileName + "(" + dbDocumentID.ToString() + ")";

            if( SheetSetMgr.EnableOnDemandCheckout)
            {
                m_UpdateThread = new System.Threading.Thread(UpdateThread);
                m_UpdateThread.Start();
            }
        }
        /// <summary>
        /// Closes every used document, stops both threads, then unlocks only if an unlock was still
        /// scheduled; a lock with no schedule is left as it is.
        /// </summary>
        internal void CloseUsedDocuments()
        {
            foreach (object o in usedDocumentIDs)
                NativeMethods.documentCloseSilent((IntPtr)o);
            usedDocumentIDs.Clear();

            if (m_UnlockThread != null)
            {
                m_UnlockThread.Abort();
            }
            if (m_UpdateThread != null)
            {
                m_UpdateThread.Abort();
            }
            if (IsLocked && UnlockScheduled)
            {
                Unlock();
            }
        }
        /// <summary>
        /// return true if document was locked at the moment
        /// </summary>
        internal bool IsLocked
        {
            get
            {
                return m_locked;
            }
        }
        /// <summary>
        /// true - sheet set will never be unlocked until request to unlock it
        /// </summary>
        public bool KeepLocked 
        {
            // Setting either value restarts the countdown. Setting true only logs. Setting false
            // schedules a short-period unlock, which Unlock and UnlockThread would otherwise skip
            // while it stays true.
            get { return m_KeepLocked; }
            set
            {
                m_KeepLocked = value;
                m_UnlockScheduledTime = DateTime.Now;

                if (m_KeepLocked)
                {
                    NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_DEBUG, "SSM# Lock keept for sheet set:" + LogingName);
                    return;
                }
                else
                {
                    NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_DEBUG, "SSM# Lock released for sheet set:" + LogingName);
                }
                ScheduleUnlock(true);
            }
        }

        /// <summary>
        /// Lock document in background and schedule auto unlock
        /// </summary>
        /// <returns></returns>
        public bool Lock()
        {
            return Lock(true);
        }

        /// <summary>
        /// Lock db in case it was not done before
        /// </summary>
        /// <returns></returns>
        public bool LockFromCreateFile()
        {
            // While the flag is set this reports success without taking a lock.
            if (DoNotLockDocumentOnWriteAccess) return true;
            return Lock();
        }

        /// <summary>
        /// Lock document in background.
        /// </summary>
        /// <returns></returns>
        public bool Lock(bool scheduleUnlock)
        {
            // object was opened in read-only mode. Ignore attempt to lock. It will be locked by archive
            if (ReadOnly) return false; 

            // The local copy is refreshed before locking so the lock covers current content. The
            // refresh result is ignored, and m_locked reflects only the documentLock return code.
            // The flag is forced true during these calls and then restored.
            if (!IsLocked)
            {
                //Using lock instead of syncronize,synchronize works only with Mutex, monitors or semaphores.
                lock (this)
                {
                    bool doNotLock = DoNotLockDocumentOnWriteAccess;
                    DoNotLockDocumentOnWriteAccess = true;
                    {
                        StringBuilder strDocID = new StringBuilder(255);
                        StringBuilder strDocPath = new StringBuilder(255);

                        if (NativeMethods.documentGetIDAndPath(dbDocumentID, strDocID, strDocID.Capacity, strDocPath, strDocPath.Capacity) == ErrorCodes.ODMACL_Success)
                        {
                            NativeMethods.DocumentUpdateLocalCopy(strDocID.ToString(), strDocPath, true);
                        }
                        m_locked = NativeMethods.documentLock(dbDocumentID, LockModeWrite) == ErrorCodes.ODMACL_Success;
                    }
                    DoNotLockDocumentOnWriteAccess = doNotLock;
                }
                if (m_locked)
                    NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_DEBUG, "SSM# Locked sheet set:" + LogingName);
                else
                {
                    NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_WARNING, "SSM# Not able to lock sheet set:" + LogingName);
                }
            }

            // Scheduling runs even if the document was already locked or locking failed, which
            // restarts the countdown.
            if(scheduleUnlock)
                ScheduleUnlock();
            return m_locked;
        }

        public bool Unlock()
        {
            // Skipped when unlocked or when KeepLocked is set; the state is checked again inside
            // the lock because UnlockThread may call this concurrently. On a failed check-in
            // m_locked stays true and false is returned.
            if (IsLocked && KeepLocked == false)
            {
                lock (this)
                {
                    if (!IsLocked) return (m_locked == false);
                    //to avoid prompts about changing drawing content update file properties linked with content
                    NativeMethods.documentSetInfo(dbDocumentID, DocumentInfoProperty, "ODM_PW_USE_COMMENTS=OFF");
                    bool doNotLock = DoNotLockDocumentOnWriteAccess;
                    DoNotLockDocumentOnWriteAccess = true;
                    if (NativeMethods.documentUnlock(dbDocumentID, OdmaClientDocumentCloseType.Checkin, LockModeWrite) == ErrorCodes.ODMACL_Success)
                    {
                        m_locked = false;

                        NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_DEBUG, "SSM# Sheet set unlocked:" + LogingName);
                    }

                    DoNotLockDocumentOnWriteAccess = doNotLock;
                    //use original property if it were updated
                    NativeMethods.documentSetInfo(dbDocumentID, DocumentInfoProperty, "ODM_PW_USE_COMMENTS=ON");

                    // Stamped after every attempt, so UpdateThread waits a full CheckUpdateTime
                    // before polling again.
                    m_LastUpdateTime = DateTime.Now;
                }
            }
            return (m_locked == false);
        }
        public void ScheduleUnlock(bool shortPeriod = false)
        {
            // Without on-demand checkout no unlock is scheduled, and the flag stays as it was.
            if (!SheetSetMgr.EnableOnDemandCheckout) return;
            m_UnlockScheduledTime = DateTime.Now;
            // Backdates the start by three quarters of UnlockTime. For example, with UnlockTime 60
            // the start is 45 s ago, so the elapsed > 60 s test passes about 15 s later.
            if (shortPeriod) m_UnlockScheduledTime = DateTime.Now - TimeSpan.FromSeconds(SheetSetMgr.UnlockTime*0.75);

            // A live thread just sees the new start time; this path returns before the flag is
            // cleared.
            if (UnlockScheduled && m_UnlockThread != null && m_UnlockThread.IsAlive)
            {
                NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_DEBUG, "SSM# Unlock re-scheduled for sheet set:" + LogingName);
                return;
            }
            else if (m_UnlockThread == null || !m_UnlockThread.IsAlive)
            {
                m_UnlockThread = new System.Threading.Thread(UnlockThread);
                UnlockScheduled = true;
                m_UnlockThread.Start();
                NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_DEBUG, "SSM# Unlock scheduled for sheet set:" + LogingName);
            }
            DoNotLockDocumentOnWriteAccess = false;
        }
        /// <summary>
        /// Stops the countdown without unlocking; m_locked is unchanged.
        /// </summary>
        internal void StopCheckInThread()
        {
            if (m_UnlockThread != null)
            {
                m_UnlockThread.Abort();
            }
            UnlockScheduled = false;
            NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_DEBUG, "SSM# Unlock un-scheduled for sheet set:" + LogingName);
        }

        /// <summary>
        /// Wakes every UnlockTime seconds. It unlocks once the countdown has passed, no other
        /// process holds the file exclusively, the flag is clear and KeepLocked is false. It exits
        /// after 15 minutes from the last schedule, when the file is gone or once unlocked. If it
        /// exits while an unlock is still scheduled, it logs an error.
        /// </summary>
        private void UnlockThread()
        {
            try
            {
                TimeSpan NowPeriod = TimeSpan.FromSeconds(SheetSetMgr.UnlockTime);
                TimeSpan ThreadPeriod = new TimeSpan(0, 15, 0);
                while (true)
                {
                    System.Threading.Thread.Sleep(NowPeriod);
                    // Short-circuit order means the exclusive file open in IsLockedByApplication
                    // and the Unlock call run only when the earlier conditions hold.
                    if ((DateTime.Now - m_UnlockScheduledTime) > NowPeriod &&
                        IsLockedByApplication == false &&
                        DoNotLockDocumentOnWriteAccess == false &&
                        KeepLocked == false &&
                        Unlock())
                    {
                        UnlockScheduled = false;
                    }
                    if ((DateTime.Now - m_UnlockScheduledTime) >= ThreadPeriod || System.IO.File.Exists(FileName) == false || IsLocked == false)
                        break;
                }
                if (UnlockScheduled)
                    NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_ERROR, "SSM# Scheduled unlock failed for sheet set:" + LogingName);
            }
            catch (System.Threading.ThreadAbortException)
            {
            }
        }
        /// <summary>
        /// return true if document is up to date at the moment
        /// </summary>
        public bool UpdateLocalCopy()
        {
            if (IsLocked) return true;
            //Using lock instead of syncronize,synchronize works only with Mutex, monitors or semaphores.
            lock (this)
            {
                NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_DEBUG, "SSM# Updating sheet set:" + LogingName);
                StringBuilder strDocID = new StringBuilder(255);
                StringBuilder strDocPath = new StringBuilder(255);

                if (NativeMethods.documentGetIDAndPath(dbDocumentID, strDocID, strDocID.Capacity, strDocPath, strDocPath.Capacity) == ErrorCodes.ODMACL_Success && NativeMethods.DocumentUpdateLocalCopy(strDocID.ToString(), strDocPath, true) == ErrorCodes.ODMACL_Success)
                {
                    m_LastUpdateTime = DateTime.Now;
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Every CheckUpdateTime seconds it refreshes the local copy while unlocked. The lock state
        /// is checked again inside lock(this) because Lock may have run during the sleep.
        /// UpdateLocalCopy re-enters the same monitor, which is allowed on the same thread.
        /// </summary>
        private void UpdateThread()
        {
            try
            {
                TimeSpan NowPeriod = TimeSpan.FromSeconds(SheetSetMgr.CheckUpdateTime);
                while (true)
                {
                    System.Threading.Thread.Sleep(NowPeriod);
                    if (IsLocked) continue;

                    //Using lock instead of syncronize,synchronize works only with Mutex, monitors or semaphores.
                    lock (this)
                    {
                        if (IsLocked) continue;
                        if ((DateTime.Now - m_LastUpdateTime) < NowPeriod) continue;

                        bool doNotLock = DoNotLockDocumentOnWriteAccess;
                        DoNotLockDocumentOnWriteAccess = true;
                        NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_DEBUG, "SSM# Polling for sheet set:" + LogingName);
                        if (UpdateLocalCopy() == false)
                            NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_ERROR, "SSM# Failed to update sheet set:" + LogingName);
                        else
                            NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_DEBUG, "SSM# Changed sheet set is updated:" + LogingName);
                        DoNotLockDocumentOnWriteAccess = doNotLock;
                        m_LastUpdateTime = DateTime.Now;
                    }
                }
            }
            catch (System.Threading.ThreadAbortException)
            {
            }
        }
        /// <summary>
        /// True when the flag is set or FileName cannot be opened for exclusive write. Any
        /// exception, including a missing file or denied access, counts as locked.
        /// </summary>
        internal bool IsLockedByApplication
        {
            get
            {
                if (m_isLockedByApplication)
                    return true;
                //Using lock instead of syncronize,synchronize works only with Mutex, monitors or semaphores.
                lock (this)
                {
                    bool doNotLock = DoNotLockDocumentOnWriteAccess;
                    DoNotLockDocumentOnWriteAccess = true;
                    try
                    {
                        FileStream fs = File.Open(FileName, FileMode.Open, FileAccess.Write, FileShare.None);
                        fs.Close();
                        DoNotLockDocumentOnWriteAccess = doNotLock;
                        return false;
                    }
                    catch { }
                    DoNotLockDocumentOnWriteAccess = doNotLock;
                }
                return true;
            }
            set { m_isLockedByApplication = value; }
        }
    }
    /// <summary>
    /// Property name constants used to tag sheet-set data.
    /// </summary>
    internal class PropNames
    {
        public const string ODMAID = "ODMAID";
        public const string LastSheetID = "LastSheetID";
        public const string SheetID = "SheetID";
        public const string TemplateODMAID = "TemplateODMAID";
        public const string DMSLocation = "Dms Location";
    }
}
