/*
 * Polls a document's application file on a one-shot timer until it can be opened for exclusive
 * write access, then checks the document in and disposes it. Start arms the timer. Each callback
 * either re-arms it and adds the interval to a running tick count, or raises
 * FileUnlockTimeoutEvent once that count passes the timeout. Stop and Dispose disarm the timer,
 * and a disposed flag makes late callbacks return early.
 */
using System;
using System.Threading;
using System.Windows.Forms;

namespace DS
{ 
    class DelayedCheckinPerformer : IDisposable
    {
        private System.Threading.Timer m_oTimer = null;
        /// <summary>
        /// The constructor overwrites this default with its lTimeOut argument.
        /// </summary>
        private long m_lTimeOut = Configuration.DelayedCheckinTimeout;
        private DsDocument m_oDoc;
        private bool m_bSilent;
        private bool m_bLeaveCopy;
        /// <summary>
        /// Elapsed polling time in milliseconds, grown by one interval per unsuccessful callback.
        /// </summary>
        private int m_lTicks;
        /// <summary>
        /// Starts true so Stop and stray callbacks do nothing before Start.
        /// </summary>
        private bool m_bIsDisposed = true;
        private TimerCallback m_oTimerDelegate;
        private uint m_lInterval;

        public event System.EventHandler FileUnlockTimeoutEvent;

        public DelayedCheckinPerformer( DsDocument oDoc, uint lInterval, uint lTimeOut )
		{
            m_lTimeOut = lTimeOut;
            m_lInterval = lInterval;

			m_oDoc = oDoc;
			m_oTimerDelegate = new TimerCallback(TimerEventProcessor);			
        }
        
        public void Start(bool bSilent, bool bLeaveCopy)
        {
            using (new Logger())
            {
                // Once a timer exists, further calls change nothing, including the silent and
                // leave-copy flags.
                if (m_oTimer == null)
                {
                    m_lTicks = 0;
                    m_bSilent = bSilent;
                    m_bLeaveCopy = bLeaveCopy;
                    // A period of zero makes the timer fire once; the callback re-arms it itself,
                    // so callbacks never overlap.
                    m_oTimer = new System.Threading.Timer(m_oTimerDelegate, null, m_lInterval, (UInt32)0);
                    m_bIsDisposed = false;
                }
            }
        }

        public void Stop()
        {
            using (new Logger())
            {
                if (m_oTimer != null && !m_bIsDisposed)
                {
                    // The flag is set before disposal so a callback already running sees it and
                    // does not re-arm.
                    m_bIsDisposed = true;
                    m_oTimer.Change(Timeout.Infinite, Timeout.Infinite);
                    m_oTimer.Dispose();
                }
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                this.Stop();
            }
        }

        private void TimerEventProcessor(Object stateInfo)
        {
            using (new Logger())
            {
				// sometimes timer callback is called after stop and dispose, so return in this case
                if (m_bIsDisposed) return;
                

                // exceeding timeout value means timeout
                if (m_lTicks > m_lTimeOut)
                {
                    FileUnlockTimeoutEvent(this, null);
                    return;
                }


                // checkin acts only if file is unlocked
                if (System.IO.File.Exists(m_oDoc.AppFilePath))
                {
                    try
                    {
                        // This open throws while another process holds the file; the catch logs it
                        // and polling continues.
                        System.IO.FileStream fs = System.IO.File.Open(
                                m_oDoc.AppFilePath,
                                System.IO.FileMode.Open,
                                System.IO.FileAccess.Write,
                                System.IO.FileShare.None); // Exclusive

                        if (fs != null)
                        {
                            fs.Close();

                            if (!m_bIsDisposed)
                            {
                                // Stopping before CheckIn keeps any further callback from starting
                                // a second check-in.
                                this.Stop();

                                if (m_oDoc.CheckIn(m_bSilent, m_bLeaveCopy, true, false) != ErrStatus.OK)
                                {
                                    MessageBox.Show(DocStorage.Instance.AppWindow, string.Format(LocalizedStrings.CheckinError, m_oDoc.AppFilePath),
                                                    LocalizedStrings.GeneralDlgTitle,
                                                    MessageBoxButtons.OK, MessageBoxIcon.Error);
                                }
                                m_oDoc.Dispose();
                                DocStorage.Instance.ValidateRibbonState();
                            }
                            return;
                        }
                    }
                    catch (System.Exception)
                    {
                        Logger.WriteError("Delayed checkin failed for document:" + m_oDoc.AppFilePath);
                    }
                }
                // Reached when the file is missing or still locked.
                m_lTicks += (int)m_lInterval;
                // re-run timer
                if (!m_bIsDisposed)
                {
                    m_oTimer.Change(m_lInterval, 0);
                }
            }
        }
    }
}
