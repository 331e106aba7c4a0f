// Stand-in for the session calls (aaApi) of rendsvccli2, the DMS client's bridge to its native rendition service
// client: a host that cannot be had. Sessions live in this process: Login opens one (the host's part), and the
// current session, its data source and user, and the calling thread's last error are kept here.
using System;
using System.Collections.Generic;
using System.Threading;

namespace rendsvccli2
{
    public static class aaApi
    {
        public enum LoginAuthMode
        {
            aaAuthModeLogical = 0,
            aaAuthModeIMS = 1
        }

        internal class Session
        {
            public string DatasourceName;
            public string UserName;
            public LoginAuthMode AuthMode;
        }

        private static readonly Dictionary<IntPtr, Session> s_sessions = new Dictionary<IntPtr, Session>();
        private static int s_lastSessionId;
        private static IntPtr s_currentSession = IntPtr.Zero;

        [ThreadStatic] private static int t_lastErrorId;
        [ThreadStatic] private static string t_lastErrorMessage;
        [ThreadStatic] private static string t_lastErrorDetail;

        /// <summary>Opens a session on the data source for the user (DMS_USER, default "user") and makes it current.</summary>
        public static IntPtr Login(string datasourceName, LoginAuthMode authMode)
        {
            lock (s_sessions)
            {
                IntPtr session = new IntPtr(Interlocked.Increment(ref s_lastSessionId));
                s_sessions[session] = new Session
                {
                    DatasourceName = datasourceName,
                    UserName = Environment.GetEnvironmentVariable("DMS_USER") ?? "user",
                    AuthMode = authMode
                };
                s_currentSession = session;
                return session;
            }
        }

        public static IntPtr GetCurrentSession()
        {
            return s_currentSession;
        }

        public static bool SetCurrentSession(IntPtr session)
        {
            lock (s_sessions)
            {
                if (!s_sessions.ContainsKey(session))
                    return SetLastError(1, "The session is not open.", "InvalidSession");
                s_currentSession = session;
                return true;
            }
        }

        public static LoginAuthMode GetCurrentLoginAuthenticationMode()
        {
            Session session = CurrentSession();
            return session != null ? session.AuthMode : LoginAuthMode.aaAuthModeLogical;
        }

        public static string GetActiveDatasourceName()
        {
            Session session = CurrentSession();
            return session?.DatasourceName;
        }

        public static int GetLastErrorId()
        {
            return t_lastErrorId;
        }

        public static string GetLastErrorMessage()
        {
            return t_lastErrorMessage;
        }

        public static string GetLastErrorDetail()
        {
            return t_lastErrorDetail;
        }

        internal static Session CurrentSession()
        {
            lock (s_sessions)
            {
                Session session;
                return s_sessions.TryGetValue(s_currentSession, out session) ? session : null;
            }
        }

        /// <summary>Records the calling thread's last error and returns false, as the failing call does.</summary>
        internal static bool SetLastError(int id, string message, string detail)
        {
            t_lastErrorId = id;
            t_lastErrorMessage = message;
            t_lastErrorDetail = detail;
            return false;
        }
    }
}
