using System;
using System.Threading;
using System.IO;
using System.Windows.Forms;

namespace DS
{
    /// <summary>
    /// This class provides delayed checkin functionality
    /// </summary>
    class DelayedCheckinPerformer
    {
        /// <summary>
        /// A Timer object
        /// </summary>
        private System.Threading.Timer m_oTimer;

        /// <summary>
        /// The document to be checked in
        /// </summary>
        private DsDocument m_oDoc;

        /// <summary>
        /// Silent mode
        /// </summary>
        private bool m_bSilent;

        /// <summary>
        /// Leave-a-copy
        /// </summary>
        private bool m_bLeaveCopy;

        /// <summary>
        /// Time elapsed since the timer was started
        /// </summary>
        private int m_lTicks;

        /// <summary>
        /// The timer delegate
        /// </summary>
        private TimerCallback m_oTimerDelegate;

        /// <summary>
        /// The timeout
        /// </summary>
        private long m_lTimeOut = Configuration.DelayedCheckinTimeout;

        /// <summary>
        /// Whether the timer has been disposed
        /// </summary>
        private bool m_bIsDisposed = true;

        /// <summary>
        /// Interval used for checking state of the file
        /// </summary>
        private UInt32 m_lInterval;

        /// <summary>
        /// This event fires when file is not unlocked by user during timeout time
        /// </summary>
        public event System.EventHandler FileUnlockTimeoutEvent;

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="oDoc">The document to be checked in</param>
        /// <param name="lInterval">Interval used for checking state of the file</param>
        /// <param name="lTimeOut">Timeout value used to go to the next step in which user is asked for confirmation</param>
        public DelayedCheckinPerformer(DsDocument oDoc, UInt32 lInterval, UInt32 lTimeOut)
        {
            m_lTimeOut = lTimeOut; 
            m_lInterval = lInterval;

            m_oDoc = oDoc;

            m_oTimerDelegate = new TimerCallback(TimerEventProcessor);
        }

        #region Public Methods

        /// <summary>
        /// Call this method to start the timer
        /// </summary>
        /// <param name="bSilent">Silent mode</param>
        /// <param name="bLeaveCopy">Leave-A-Copy mode</param>
        public void Start(bool bSilent, bool bLeaveCopy)
        {
            using (new Logger())
            {

                if (m_oTimer == null)
                {
                    m_lTicks = 0;

                    m_bSilent = bSilent;
                    m_bLeaveCopy = bLeaveCopy;
                    m_oTimer = new System.Threading.Timer(m_oTimerDelegate, null, m_lInterval, 0);
                    m_bIsDisposed = false;
                }
            }
        }

        /// <summary>
        /// Call this method to stop the timer
        /// </summary>
        public void Stop()
        {
            using (new Logger())
            {
                if (m_oTimer != null && m_bIsDisposed == false)
                {
                    m_bIsDisposed = true;
                    m_oTimer.Change(Timeout.Infinite, Timeout.Infinite);
                    m_oTimer.Dispose();
                }
            }
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Timer event processor
        /// </summary>
        /// <param name="stateInfo"></param>
        private void TimerEventProcessor(Object stateInfo)
        {
            using (new Logger())
            {
                if (m_bIsDisposed == true)
                {
                    return;
                }

                if (m_lTicks > m_lTimeOut)
                {
                    FileUnlockTimeoutEvent(this, null);
                    return;
                }

                if (File.Exists(m_oDoc.AppFilePath) == true)
                {
                    try
                    {
                        FileStream oFile = File.Open(m_oDoc.AppFilePath, FileMode.Open, FileAccess.Write, FileShare.None);
                        if (oFile != null)
                        {
                            oFile.Close();

                            if (m_bIsDisposed == false)
                            {
                                Stop();

                                if (m_oDoc.CheckIn(m_bSilent, m_bLeaveCopy, true, false) != WMResult.WM_SUCCESS)
                                {
                                    MessageBox.Show(DocStorage.Instance.AppWindow, string.Format(LocalizedStrings.CheckinError, m_oDoc.AppFilePath), LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                                }

                                m_oDoc.Dispose();

                                DocStorage.Instance.ValidateRibbonState();
                            }

                            return;
                        }
                    }
                    catch (Exception)
                    {
                        Logger.WriteError("Delayed checkin failed for document:" + m_oDoc.AppFilePath);
                    }
                }
                m_lTicks += (int)m_lInterval;

                if (m_bIsDisposed == false)
                {
                    m_oTimer.Change(m_lInterval, 0);
                }
            }
        }

        #endregion
    }
}
