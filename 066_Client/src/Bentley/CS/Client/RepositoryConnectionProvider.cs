using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

using Bentley.ECSystem;
using Bentley.ECSystem.Extensibility;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;

using Bentley.ECObjects.Schema;
using Bentley.ECObjects.Instance;

using DmsUtility;
using DMSServerExtension;
using Bentley.Collections;
using Bentley.CS.Shared;

namespace Bentley.CS.Client
{
    /// <summary>
    /// Implementation of the <see cref="IRepositoryConnectionProvider"/> abstract class for the ProjectWise client 
    /// ECPlugin.
    /// </summary>
    /// <remarks>This is nearly identical to the ProjectWise CE client version; however, it creates a 
    /// <see cref="IRepositoryConnectionService"/> instance through remoting rather than directly instantiating it.</remarks>
    [ECExtension]
    public class RepositoryConnectionProvider : DMSRepositoryProvider
    {
        private Dictionary<string, Pair<RepositoryConnection, RepositoryConnectionService>> m_connectionsHash;
        private Dictionary<string, RepositoryConnection> m_remoteConnectionsHash;

        [DllImport("dmscli.dll")]
        private static extern bool aaApi_SetCurrentSession2(ulong session);

        private Dictionary<string, Pair<RepositoryConnection, RepositoryConnectionService>> ConnectionsHash
        {
            get 
            {
                lock(this)
                {
                    if (null == m_connectionsHash)
                        m_connectionsHash = new Dictionary<string,Pair<RepositoryConnection,RepositoryConnectionService>>();
                }
                return m_connectionsHash; 
            }
        }

        private Dictionary<string, RepositoryConnection> RemoteConnectionsHash
        {
            get 
            {
                lock(this)
                {
                    if (null == m_remoteConnectionsHash)
                        m_remoteConnectionsHash = new Dictionary<string, RepositoryConnection>();
                }
                return m_remoteConnectionsHash; 
            }
        }


        /// <summary>
        /// Obtains a connection to the ProjectWise data source specified by the specified string.
        /// </summary>
        /// <param name="session">The ECSession under which the connection is being made.</param>
        /// <param name="location">The string which specifies the location of the data source to connect to.</param>
        /// <param name="connectionInfo">This connectionInfo parameter holds properties (such as username and password)  
        /// which will be used to connect.</param>
        /// <param name="extendedParameters">Optional provider-specific parameters.</param>
        /// <returns>A <see cref="RepositoryConnection"/> which holds an open connection to the ProjectWise
        /// data source specified by the given location.
        /// You must call Dispose or use the C# using statement to release unmanaged resources allocated by a connection
        /// when it is no longer needed.
        /// REFCOUNTED
        /// </returns>
        /// <exception cref="ArgumentNullException">Thrown if one of the parameters is null.</exception>
        /// <remarks>Authentication(...) is called if Open doesn't succeed with NoProjectwiseCredentials.</remarks>
        /// <exception cref="InvalidOperationException">Thrown if the connection cannot be opened.</exception>
        /// <exception cref="CannotOpenRepositoryException">Cannot open with the information given.
        /// The client can try again with the data received in CannotOpenException::GetExtendedData()
        /// for instance if the username/password should be different.
        /// </exception>
        /// <exception cref="NoProjectwiseCredentialsException">Thrown if the specified data source required username or
        /// password and none could be obtained from the given name/value collection or Windows registry.</exception>
        public override RepositoryConnection Open(ECSession session,
                                                    string location,
                                                    ConnectionInfo connectionInfo,
                                                    IExtendedParameters extendedParameters)
        {
            RepositoryConnection localConnection = base.Open(session, location, connectionInfo, extendedParameters);
            RepositoryConnectionService connectionService;
            RepositoryConnection connection;
            try
            {
                DMSSession dmsSession = localConnection.ExtendedData.GetValueAs<DMSSession>("DMSServerExtension.SessionHandle", null);

                connectionService = m_get_Proxy(dmsSession);
                ConnectionInfo emptyConnectionInfo = new ConnectionInfo();

                connection = connectionService.Open(session, Constants.PLUGIN_ID, location, emptyConnectionInfo, extendedParameters);
                connection.ExtendedDataValueSetter.Add("DMSServerExtension.SessionHandle", dmsSession);

                connection.ConnectionInfo.Fields = localConnection.ConnectionInfo.Fields;
            }
            catch
            {
                base.Close(localConnection, extendedParameters);
                throw;
            }
            lock (this)
            {
                ConnectionsHash.Add(connection.ConnectionID, new Pair<RepositoryConnection, RepositoryConnectionService>(localConnection, connectionService));
                RemoteConnectionsHash.Add(localConnection.ConnectionID, connection);
            }
            return connection;
        }

        /// <summary>
        /// Closes the specified ProjectWise data source connection.
        /// </summary>
        /// <param name="connection">The ProjectWise data source connection to close.</param>
        /// <param name="extendedParameters">Optional provider-specific parameters.</param>
        /// <exception cref="ArgumentNullException">thrown if a required parameter is null.</exception>
        /// <exception cref="InvalidOperationException">thrown if the connection belongs to a different ECSession.</exception>
        public override void Close(RepositoryConnection connection, IExtendedParameters extendedParameters)
        {
            if (this[connection])
            {
                RepositoryConnectionService connectionService = m_get_Proxy(connection.ConnectionID);
                connectionService.Close(connection, extendedParameters);
            }

            if (null != connection && null != connection.ConnectionID)
            {
                RepositoryConnection localConnection = m_get_LocalConnection(connection.ConnectionID);
                if (null != localConnection)
                {
                    base.Close(localConnection, extendedParameters);
                    lock (this)
                    {
                        ConnectionsHash.Remove(connection.ConnectionID);
                        RemoteConnectionsHash.Remove(localConnection.ConnectionID);
                    }
                }
            }
        }

        /// <summary>
        /// Creates a new ProjectWise document folder and returns a connection to it.
        /// </summary>
        /// <param name="session">The ECSession under which the request is being made.</param>
        /// <param name="propertiesInstance">ECClass properties of the instance contain information about how
        /// creation should go.
        /// 
        /// Example:
        /// 
        /// properties.PropertyValues["Location"];  //string: Provider-specific location data source (example: file path)
        /// properties.PropertyValues["ConnectionInfo"]; //struct: ECConnectionInfo struct containing provider-specific 
        /// //connection info (example: username/password collection).  NOTE: struct members can be accessed using
        /// //IECInstance.GetPrimitiveProperty(propName, member) or IECInstance.PropertyValues[propertyName][member] where
        /// //member is a string with the struct member name, or an int with the member index.
        /// properties.Parameters; //providerspecific parameters (for instance user defined property names and values).
        /// </param>
        /// <param name="extendedParameters">Optional provider-specific parameters.</param>
        /// <returns>A new <see cref="RepositoryConnection"/> to a DMS folder.
        /// You must call Dispose or use the C# using statement to release unmanaged resources allocated by a connection
        /// when it is no longer needed.
        /// REFCOUNTED
        /// </returns>
        /// <exception cref="ArgumentNullException">Thrown if one of the parameters is null.</exception>
        /// <remarks>Authentication() is called if Create doesn't succeed with NoProjectwiseCredentials.</remarks>
        /// <exception cref="InvalidOperationException">Thrown if the connection cannot be opened.</exception>
        /// <exception cref="CannotOpenRepositoryException">Cannot open with the information given.
        /// The client can try again with the data received in CannotOpenException::GetExtendedData()
        /// for instance if the username/password should be different.
        /// </exception>
        /// <exception cref="NoProjectwiseCredentialsException">Thrown if the specified data source required username or
        /// password and none could be obtained from the given name/value collection or Windows registry.</exception>
        public override  RepositoryIdentifier Create (ECSession session,
                                                      IECInstance propertiesInstance,
                                                      IExtendedParameters extendedParameters) 
        {
            return base.Create(session, propertiesInstance, extendedParameters);
        }
    
        /// <summary>
        /// Returns a ConnectionFormatInfo for the ProjectWise data source connection type.
        /// </summary>
        /// <param name="session">The ECSession under which the request is being made.</param>
        /// <param name="includeValues">Whether to fill out values in the returned ConnectionFormatInfo.  false means
        /// that the collection of field pairs will be empty.</param>
        /// <param name="extendedParameters">Optional provider-specific parameters.</param>
        /// <returns>A <see cref="ConnectionFormatInfo"/> object which indicates the formatting of fields in a 
        /// ProjectWise data source connection.</returns>
        /// <exception cref="ArgumentNullException">If session is null.</exception>
        public override ConnectionFormatInfo GetConnectionFormat(ECSession session,
                                                                   bool includeValues,
                                                                   IExtendedParameters extendedParameters)
        {
            return base.GetConnectionFormat(session, includeValues, extendedParameters);
        }
    
        /// <summary>
        /// Gets a collection of ECClass objects which describe what properties can be used when creating a ProjectWise
        /// DMS folder.
        /// </summary>
        /// <param name="session">The ECSession under which the request is being made.</param>
        /// <param name="extendedParameters">Optional provider-specific parameters.</param>
        /// <returns>A collection of IECClasses that desribe what is allowed (that is, provider-specific name/value pairs)
        /// for creating a ProjectWise folder connection.</returns>
        public override ICollection<IECClass> GetCreationProperties(ECSession session,
                                                                    IExtendedParameters extendedParameters)
        {
            return base.GetCreationProperties(session, extendedParameters);
        }

        /// <summary>
        /// Gets a custom identifier for the ProjectWise data source connection at the specified location.
        /// </summary>
        /// <param name="session">The current ECSession.</param>
        /// <param name="location">The ProjectWise data source location.</param>
        /// <param name="extendedParameters">Optional provider-specific parameters.</param>
        /// <returns>A provider-specific RepositoryIdentifier of the ProjectWise data source.</returns>
        /// <exception cref="ArgumentNullException">Thrown if one of the parameters is null.</exception>
        public override RepositoryIdentifier GetIdentifier(ECSession session,
                                                             string location,
                                                             IExtendedParameters extendedParameters)
        {
            return base.GetIdentifier(session, location, extendedParameters);
        }

        /// <summary>
        /// Gets known ProjectWise folders.
        /// </summary>
        /// <param name="session">The current ECSession.</param>
        /// <param name="extendedParameters">Optional provider-specific parameters.</param>
        /// <returns>A collection of RepositoryIdentifier that provides a list of known ProjectWise folders.
        /// </returns>
        /// <exception cref="ArgumentNullException">Thrown if a required parameter is null.</exception>
        public override ICollection<RepositoryIdentifier> GetKnownRepositories(ECSession session,
                                                                                 IExtendedParameters extendedParameters)
        {
            return base.GetKnownRepositories(session, extendedParameters);
        }

        /// <summary>
        /// Gets the open ProjectWise data source connections for a session by repository identifier.
        /// </summary>
        /// <param name="session">The current ECSession.</param>
        /// <param name="repository">A RepositoryIdentifier used to retrieve open connections for.  A null value 
        /// will return all open ProjectWise data source connections.</param>
        /// <param name="extendedParameters">Optional provider-specific parameters.</param>
        /// <returns>A collection of <see cref="RepositoryConnection"/> s that provides a list of open ProjectWise data
        /// source connections which match the given RepositoryIdentifier.
        /// You must call Dispose or use the C# using statement to release unmanaged resources allocated by open 
        /// connections when they are no longer needed.
        /// REFCOUNTED
        /// </returns>
        /// <exception cref="ArgumentNullException">Thrown if session is null.</exception>
        public override ICollection<RepositoryConnection> GetOpenConnections(ECSession session,
                                                                               RepositoryIdentifier repository,
                                                                               IExtendedParameters extendedParameters)
        {
            if (null == session)
            {
                throw Bentley.Exceptions.ThrowingPolicy.Apply(new System.ArgumentNullException("session"));
            }

            List<RepositoryConnection> connections = new List<RepositoryConnection>();

            ICollection<RepositoryConnection> localConnections = base.GetOpenConnections(session, extendedParameters);
            if (null != localConnections)
            {
                lock (this)
                {
                    foreach (RepositoryConnection localConnection in localConnections)
                    {
                        RepositoryConnection remoteConnection = m_get_RemoteConnection(localConnection.ConnectionID);
                        if (null == remoteConnection)
                        {
                            throw Bentley.Exceptions.ThrowingPolicy.Apply(new Exception("Could not retrieve the corresponding remote connection."));
                        }
                        if (null == repository || (repository.ECPluginID == remoteConnection.RepositoryIdentifier.ECPluginID &&
                                                  repository.Location == remoteConnection.RepositoryIdentifier.Location))
                        {
                            connections.Add(remoteConnection);
                        }
                    }
                }
            }
            return connections;
        }

        /// <summary>
        /// Gets all the open data source connections for a session.
        /// </summary>
        /// <param name="session">The current ECSession.</param>
        /// <param name="extendedParameters">Optional provider-specific parameters.</param>
        /// <returns>A collection of RepositoryConnection that provides a list of open ProjectWise data source 
        /// connections.  You must call Dispose or use the C# using statement to release unmanaged resources allocated 
        /// by a connection when it is no longer needed.
        /// REFCOUNTED
        /// </returns>
        public override ICollection<RepositoryConnection> GetOpenConnections(ECSession session, IExtendedParameters extendedParameters)
        {
            return GetOpenConnections(session, null, extendedParameters);
        }

        /// <summary>
        /// Gets the state of the data source connection.
        /// </summary>
        /// <param name="connection">The data source connection.</param>
        /// <param name="extendedParameters">Optional provider-specific parameters.</param>
        /// <returns>Returns whether or not the connection is <c>InSync</c>, <c>OutOfSync</c>, or <c>Lost</c>.</returns>
        /// <exception cref="ArgumentNullException">Thrown if a required parameter is null.</exception>
        /// <exception cref="InvalidOperationException">Thrown if the connection belongs to a different ECSession.</exception>
        /// <exception cref="Exceptions.ArgumentException">Thrown if the RepositoryConnection is created with
        /// auto sync turned off.</exception>
        public override ConnectionState GetState(RepositoryConnection connection,
                                                   IExtendedParameters extendedParameters)
        {
            if (!this[connection])
            {
                return ConnectionState.Lost;
            }
            RepositoryConnectionService connectionService = m_get_Proxy(connection.ConnectionID);
            return connectionService.GetState(connection, extendedParameters);
        }

        /// <summary>
        /// Gets the ECPluginIdentifier for this ECPlugin.
        /// </summary>
        /// <param name="ecSession">The ECSession.</param>
        /// <returns>The ECPluginIdentifier which has the ID and name of this ECPlugin.</returns>
        /// <exception cref="ArgumentNullException">If ecSession is null.</exception>
        public override ECPluginIdentifier GetECPluginIdentifier(ECSession ecSession)
        {
            return new ECPluginIdentifier(Constants.PLUGIN_ID, Constants.PLUGIN_NAME);
        }

        private RepositoryConnectionService m_get_Proxy(DMSSession t)
        {
            // Initialize to null on purpose.
            RepositoryConnectionService retVal = null;

            lock (this)
            {
            aaApi_SetCurrentSession2(t.Handle);

            retVal = (RepositoryConnectionService)typeof(RepositoryConnectionService).Assembly
                .GetType("Bentley.ECSystem.Repository.RepositoryConnectionRemoteServiceProxy")
                .GetConstructor(Type.EmptyTypes)
                .Invoke(null);
            }

            return retVal;
        }

        private RepositoryConnectionService m_get_Proxy(string t)
        {
            if (!ConnectionsHash.ContainsKey(t))
            {
                return null;
            }
            return ConnectionsHash[t].Second;
        }

        private RepositoryConnection m_get_LocalConnection(string t)
        {
            if (!ConnectionsHash.ContainsKey(t))
            {
                return null;
            }
            return ConnectionsHash[t].First;
        }

        private RepositoryConnection m_get_RemoteConnection(string t)
        {
            if (!RemoteConnectionsHash.ContainsKey(t))
            {
                return null;
            }
            return RemoteConnectionsHash[t];
        }

        [System.Runtime.CompilerServices.IndexerName("LoggedInToDms")]
        private bool this[RepositoryConnection t]
        {
            get { return (null != t && ConnectionsHash.ContainsKey(t.ConnectionID)); }
        }
    }
}
