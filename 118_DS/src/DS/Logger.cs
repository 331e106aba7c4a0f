using System;
using System.Diagnostics;
using System.Reflection;
using System.Runtime.InteropServices;
using PWIntegratorNet;

namespace DS
{
    /// <summary>
    /// A class used for logging purposes.
    /// </summary>
    public class Logger : IDisposable
    {
        #region Attributes
        private string m_sEntryPoint;
        private static INotificationWindow s_inWindow;
        #endregion

        #region Interface
        /// <summary>
        /// Class constructor. Used to trace the functions.
        /// </summary>
        public Logger()
        {
            m_sEntryPoint = "";
            StackTrace st = new StackTrace();
            if (st.FrameCount < 2)
                return;    //in case of invalid stack trace

            MethodBase mb = st.GetFrame(1).GetMethod();
            if (null != mb)
            {
                m_sEntryPoint = (null != mb.DeclaringType) ?
                    mb.DeclaringType.FullName + "." : "";
                m_sEntryPoint += mb.Name;
                WriteTrace("ENTER:" + m_sEntryPoint);
            }
        }

        /// <summary>
        /// Logs an informational message to the Logging Server.
        /// </summary>
        /// <param name="messageType">The severity of the message.</param>
        /// <param name="message">The message to be submitted to the Logging Server.</param>
        /// <returns>The return values of this function are the return values of function odmaClient_writeLogMessageW().</returns>
        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_writeLogMessageW", CharSet = CharSet.Unicode)]
        public static extern uint WriteLogMessage(PWIntegratorNet.LOGGER_SEVERITY messageType,
            string message);

        /// <summary>
        /// IDisposable implementation.
        /// </summary>
        public void Dispose()
        {
            if (!string.IsNullOrEmpty(m_sEntryPoint))
                WriteTrace("LEAVE:" + m_sEntryPoint);
        }

        /// <summary>
        /// Call this method to write a informational message to the trace window.
        /// </summary>
        /// <param name="sMessage">Message to write.</param>
        public static void WriteTrace(string sMessage)
        {
            WriteLogMessage(PWIntegratorNet.LOGGER_SEVERITY.LOG_INFO, sMessage);
        }

        /// <summary>
        /// Call this method to write an error message to the trace window.
        /// </summary>
        /// <param name="sMessage">Message to write.</param>
        public static void WriteError(string sMessage)
        {
            WriteLogMessage(PWIntegratorNet.LOGGER_SEVERITY.LOG_ERROR, sMessage);
        }

        /// <summary>
        /// Call this method to write a warning message to the trace window.
        /// </summary>
        /// <param name="sMessage">Message to write.</param>
        public static void WriteWarning(string sMessage)
        {
            WriteLogMessage(PWIntegratorNet.LOGGER_SEVERITY.LOG_WARNING, sMessage);
        }

        /// <summary>
        /// Write a notification to the notification window, if one exists.
        /// </summary>
        /// <param name="sMessage">Notification text.</param>
        /// <param name="sWindowCaption">Notification window caption.</param>
        /// <param name="priority">Notification priority level.</param>
        public static void WriteNotification(string sMessage, string sWindowCaption, NotificationPriority priority)
        {
            if (null != s_inWindow &&
                Configuration.LowestAllowedNotifications != NotificationPriority.unknown &&
                priority >= Configuration.LowestAllowedNotifications)
            {
                s_inWindow.WriteNotification(sMessage, sWindowCaption, priority);
            }
        }

        /// <summary>
        /// Write a notification to the notification window, if one exists.
        /// </summary>
        /// <param name="sMessage">Notification text.</param>
        /// <param name="priority">Notification priority level.</param>
        public static void WriteNotification(string sMessage, NotificationPriority priority)
        {
            WriteNotification(sMessage, LocalizedStrings.GeneralDlgTitle, priority);
        }

        /// <summary>
        /// Write a lock/unlock notification to the notification window, if one exists.
        /// </summary>
        /// <param name="sMessage">Notification text.</param>
        /// <param name="priority">Notification priority level.</param>
        /// <remarks>These are always of information priority, so the notification is not constructed
        /// if we don't know about the lock/unlock messages.</remarks>
        public static void WriteLockUnlockNotification(string sMessage, NotificationPriority priority)
        {
            if (Configuration.NotifyLockUnlock)
            {
                WriteNotification(sMessage, LocalizedStrings.GeneralDlgTitle, priority);
            }
        }

        /// <summary>
        /// Tell the Logger class which Notification Window to use.
        /// </summary>
        /// <param name="inWindow">INotificationWindow interface to use.</param>
        public static void SetNotificationWindow(INotificationWindow inWindow)
        {
            s_inWindow = inWindow;
        }
        #endregion
    } //end of Logger class
} //end of DS space
