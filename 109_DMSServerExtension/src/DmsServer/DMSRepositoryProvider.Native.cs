// The half of DMSRepositoryProvider whose bodies were native: sessions of the DMS server API per connection, opening a
// connection to the data source the server serves, and the list of its repositories.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Threading;
using Bentley.Collections;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;

namespace DMSServerExtension
{
    public partial class DMSRepositoryProvider
    {
        private static readonly ThreadLocal<DmsUtility.DMSSession> s_threadSession = new ThreadLocal<DmsUtility.DMSSession>();

        /// <summary>The DMS session that serves a connection; with create, the server's own session where the connection has none.</summary>
        public static DmsUtility.DMSSession GetDMSSession(RepositoryConnection connection, bool create)
        {
            if (null == connection)
                throw new ArgumentNullException("connection");
            DmsUtility.DMSSession dmsSession = connection.ExtendedData.GetValueAs<DmsUtility.DMSSession>(PWConstants.ECSESSION_DMSHANDLE, null);
            if (null == dmsSession && create)
            {
                dmsSession = CreateDMSSession(connection.Session.SessionID, m_bUseThreadSession);
                dmsSession.Connection = connection;
                connection.ExtendedDataValueSetter[PWConstants.ECSESSION_DMSHANDLE] = dmsSession;
            }
            return dmsSession;
        }

        /// <summary>
        /// A session of the DMS server API for an EC session, signed in to the data source the server serves; with
        /// useThreadSession, one session for each thread.
        /// </summary>
        internal static DmsUtility.DMSSession CreateDMSSession(string sessionID, bool useThreadSession)
        {
            if (useThreadSession && null != s_threadSession.Value)
                return s_threadSession.Value;
            IntPtr handle = Module1.aaApi_Login(null, sessionID, null);
            if (IntPtr.Zero == handle)
                throw new DMSConnectionException("The DMS server serves no data source", 50001);
            DmsUtility.DMSSession dmsSession = new DmsUtility.DMSSession((ulong)handle.ToInt64());
            if (useThreadSession)
                s_threadSession.Value = dmsSession;
            return dmsSession;
        }

        /// <summary>Signs in to the data source at location with the connection's user name and password.</summary>
        public override RepositoryConnection Open(ECSession session, string location, ConnectionInfo connectionInfo, IExtendedParameters contextData)
        {
            if (null == session)
                throw new ArgumentNullException("session");
            if (null == location)
                throw new ArgumentNullException("location");
            connectionInfo = connectionInfo ?? new ConnectionInfo();
            RepositoryIdentifier repository = GetIdentifier(session, location, contextData);
            if (null == repository)
                throw new DMSConnectionException(string.Format(CultureInfo.CurrentCulture, "The data source {0} is not known", location), 50002);
            IntPtr handle = Module1.aaApi_Login(location, connectionInfo.GetField("username")?.Value, connectionInfo.GetField("password")?.Value);
            if (IntPtr.Zero == handle)
                throw new DMSConnectionException(string.Format(CultureInfo.CurrentCulture, "Could not sign in to {0}", location), 50003);
            RepositoryConnection connection = new RepositoryConnection(session, repository, connectionInfo);
            connection.ExtendedDataValueSetter[PWConstants.ECSESSION_DMSHANDLE] = new DmsUtility.DMSSession((ulong)handle.ToInt64());
            OnConnectionOpened(session, connection);
            return connection;
        }

        /// <summary>The data sources the server serves (refreshed each minute).</summary>
        public override ICollection<RepositoryIdentifier> GetKnownRepositories(ECSession session, IExtendedParameters contextData)
        {
            lock (m_repositoryList)
            {
                if (!m_repositoryListLoaded || DateTime.Now - m_repositoryListRefreshed > TimeSpan.FromMinutes(1))
                {
                    m_repositoryList.Clear();
                    char[] name = new char[260];
                    unsafe
                    {
                        fixed (char* buffer = name)
                        {
                            if (0 != Module1.aaApi_GetDatasourceName(buffer, name.Length))
                            {
                                string location = new string(buffer);
                                RepositoryIdentifier repository = new RepositoryIdentifier(GetECPluginIdentifier(session).ECPluginID, location, location, null);
                                repository.ImageKey = GetRepositoryImage();
                                m_repositoryList.Add(repository);
                            }
                        }
                    }
                    m_repositoryListLoaded = true;
                    m_repositoryListRefreshed = DateTime.Now;
                }
                return new List<RepositoryIdentifier>(m_repositoryList);
            }
        }
    }
}
