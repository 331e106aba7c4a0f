/*
 * Writes trace, error and warning messages through a native logging function, and passes user
 * notifications to one static notification window. Creating a Logger records the calling method's
 * full name and logs an ENTER line; disposing it logs the matching LEAVE line, so a using block
 * around a method body brackets it in the trace. Notifications are dropped until
 * SetNotificationWindow supplies a window.
 */
using PWIntegratorNet;
using System;
using System.Runtime.InteropServices;

namespace DS
{
    public class Logger : IDisposable
    {
        internal static class NativeMethods
        {
            [DllImport("idodmacl.dll", EntryPoint = "odmaClient_writeLogMessageW", CharSet = CharSet.Unicode)]
            public static extern uint WriteLogMessage(LOGGER_SEVERITY messageType, string message);
        }

        #region private

        string m_sEntryPoint;
        /// <summary>
        /// Shared by every Logger and static caller; while null, all notifications are silently
        /// discarded.
        /// </summary>
        static INotificationWindow s_inWindow = null;

        #endregion

        public Logger()
        {
            m_sEntryPoint = "";
            System.Diagnostics.StackTrace stackTrace = new System.Diagnostics.StackTrace();
            if ( stackTrace.FrameCount < 2 )
                return;
            // Frame 0 is this constructor, so frame 1 is the method that created the Logger.
            System.Reflection.MethodBase mbFrame = stackTrace.GetFrame(1).GetMethod();
            if ( mbFrame == null )
                return;
            // For method Save on type DS.Doc this builds "DS.Doc.Save"; without a declaring type
            // only the method name remains.
            m_sEntryPoint = (mbFrame.DeclaringType != null) ? mbFrame.DeclaringType.FullName + "." : "";
            m_sEntryPoint += mbFrame.Name;
            WriteTrace("ENTER:" + m_sEntryPoint);
        }

        public void Dispose()
        {
            Dispose(true);
			GC.SuppressFinalize(this);		
		}

        protected virtual void Dispose(bool disposing)
        {
            // An empty entry point means the constructor returned before logging ENTER, so no
            // unpaired LEAVE is written.
            if ( disposing  && !string.IsNullOrEmpty(m_sEntryPoint) )
                WriteTrace("LEAVE:" + m_sEntryPoint );
		}

        static public void WriteTrace( string sMessage )
        { 
            NativeMethods.WriteLogMessage(LOGGER_SEVERITY.LOG_INFO,  sMessage);
        }

        static public void WriteError( string sMessage )
		{
            NativeMethods.WriteLogMessage(LOGGER_SEVERITY.LOG_ERROR,  sMessage);
        }

        static public void WriteWarning(string sMessage)
        {
            NativeMethods.WriteLogMessage(LOGGER_SEVERITY.LOG_WARNING, sMessage);
        }

        static public void WriteNotification( string sMessage, string sWindowCaption, NotificationPriority priority )
        {
            // A configured threshold of unknown turns notifications off entirely; otherwise the
            // priority must compare at or above the threshold.
            if ( s_inWindow != null && Configuration.LowestAllowedNotifications != NotificationPriority.unknown && priority >= Configuration.LowestAllowedNotifications )
                s_inWindow.WriteNotification( sMessage, sWindowCaption, priority );
        }

        static public void WriteNotification( string sMessage, NotificationPriority priority )
        {
            WriteNotification( sMessage, LocalizedStrings.GeneralDlgTitle, priority );
        }

        static public void WriteLockUnlockNotification( string sMessage, NotificationPriority priority )
        {
            if ( Configuration.NotifyLockUnlock )
                WriteNotification( sMessage, LocalizedStrings.GeneralDlgTitle, priority );
        }

        static public void SetNotificationWindow( INotificationWindow inWindow )
        {
            s_inWindow = inWindow;
        }
    }
}
