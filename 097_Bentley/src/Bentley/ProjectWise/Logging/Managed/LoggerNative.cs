using System;
using Legacy = Bentley.ProjectWise.Logging;

namespace Bentley.ProjectWise.Logging.Managed
{
    internal partial class Logger
    {
        /// <summary>
        /// The logger of that name from the logging library, which caches it.
        /// </summary>
        public static unsafe Logger GetLogger(string nameSpace)
        {
            fixed (char* pName = nameSpace)
            {
                return new Logger(NativeLogging.GetLogger(pName));
            }
        }

        /// <summary>
        /// Returns true if messages of the specified severity are logged.
        /// </summary>
        public virtual unsafe bool IsSeverityEnabled(SEVERITY sev)
        {
            if (m_pLogger == null)
                return false;
            var isSeverityEnabled = (delegate* unmanaged[Cdecl]<Legacy::ILogger*, Legacy::SEVERITY, byte>)m_pLogger->Vtbl->IsSeverityEnabled;
            return isSeverityEnabled(m_pLogger, (Legacy::SEVERITY)sev) != 0;
        }

        /// <summary>
        /// Log a message.
        /// </summary>
        public virtual unsafe void Message(SEVERITY sev, string msg)
        {
            if (m_pLogger == null || msg == null)
                return;
            var message = (delegate* unmanaged[Cdecl]<Legacy::ILogger*, Legacy::SEVERITY, char*, void>)m_pLogger->Vtbl->Message;
            fixed (char* pMsg = msg)
            {
                message(m_pLogger, (Legacy::SEVERITY)sev, pMsg);
            }
        }

        /// <summary>
        /// Log a message with an explicit namespace: it goes to the logger of that name.
        /// </summary>
        public virtual void Message(string nameSpace, SEVERITY sev, string msg)
        {
            Utils.Log.Message(nameSpace, sev, msg);
        }
    }
}
