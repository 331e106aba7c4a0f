// Stand-in for the repository-connection part of the maker's Bentley.ECSystem library (not served): connections,
// their identifiers and credentials, the provider base class that plug-ins derive from, and the service that the
// framework routes calls through to the provider of a connection's plug-in.
using System;
using System.Collections.Generic;
using Bentley.Collections;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem.Session;

namespace Bentley.ECSystem.Repository
{
    /// <summary>Which plug-in serves a repository, and where the repository is.</summary>
    [Serializable]
    public class RepositoryIdentifier
    {
        public RepositoryIdentifier(string ecPluginId, string location, string label = null, string description = null)
        {
            ECPluginID = ecPluginId;
            Location = location;
            Label = label ?? location;
            Description = description;
        }

        public string ECPluginID { get; }
        public string Location { get; }
        public string Label { get; set; }
        public string Description { get; set; }
        public string ImageKey { get; set; }

        public override bool Equals(object obj)
        {
            RepositoryIdentifier other = obj as RepositoryIdentifier;
            return other != null && other.ECPluginID == ECPluginID && other.Location == Location;
        }

        public override int GetHashCode() => (ECPluginID + "|" + Location).GetHashCode();
    }

    public class ConnectionFieldInfo
    {
        public ConnectionFieldInfo()
        {
        }

        public ConnectionFieldInfo(string id, string value)
        {
            ID = id;
            Value = value;
        }

        public string ID { get; set; }
        public string Value { get; set; }
    }

    /// <summary>The credentials and other fields of a connection.</summary>
    [Serializable]
    public class ConnectionInfo
    {
        public ConnectionInfo()
        {
            Fields = new ConnectionFieldInfo[0];
        }

        public ConnectionFieldInfo[] Fields { get; set; }

        public ConnectionFieldInfo GetField(string id) => Array.Find(Fields ?? new ConnectionFieldInfo[0], f => f.ID == id);

        public void SetField(string id, string value)
        {
            ConnectionFieldInfo field = GetField(id);
            if (field != null)
            {
                field.Value = value;
                return;
            }
            List<ConnectionFieldInfo> fields = new List<ConnectionFieldInfo>(Fields ?? new ConnectionFieldInfo[0]);
            fields.Add(new ConnectionFieldInfo(id, value));
            Fields = fields.ToArray();
        }
    }

    /// <summary>An open connection of a session to a repository.</summary>
    public class RepositoryConnection : IDisposable
    {
        private readonly ExtendedParameters m_extendedData = new ExtendedParameters();

        public RepositoryConnection(ECSession session, RepositoryIdentifier repositoryIdentifier, ConnectionInfo connectionInfo)
        {
            Session = session;
            RepositoryIdentifier = repositoryIdentifier;
            ConnectionInfo = connectionInfo ?? new ConnectionInfo();
            ConnectionID = Guid.NewGuid().ToString();
        }

        /// <summary>The connection as another process receives it: the same id, none of this side's extended data.</summary>
        internal RepositoryConnection CopyAcrossProcesses()
        {
            return new RepositoryConnection(Session, RepositoryIdentifier, new ConnectionInfo { Fields = ConnectionInfo.Fields }, ConnectionID);
        }

        private RepositoryConnection(ECSession session, RepositoryIdentifier repositoryIdentifier, ConnectionInfo connectionInfo, string connectionId)
            : this(session, repositoryIdentifier, connectionInfo)
        {
            ConnectionID = connectionId;
        }

        /// <summary>Connections are one where their ids are (a connection and its copy in another process).</summary>
        public override bool Equals(object obj) => obj is RepositoryConnection && ((RepositoryConnection)obj).ConnectionID == ConnectionID;
        public override int GetHashCode() => ConnectionID.GetHashCode();

        public ECSession Session { get; }
        public RepositoryIdentifier RepositoryIdentifier { get; }
        public ConnectionInfo ConnectionInfo { get; }
        public string ConnectionID { get; }

        /// <summary>The label of the user signed in: the connection's user name.</summary>
        public string UserLabel => ConnectionInfo.GetField("username")?.Value;
        public IExtendedParameters ExtendedData => m_extendedData;
        public IExtendedParameters ExtendedDataValueSetter => m_extendedData;

        public void Dispose()
        {
        }
    }

    public enum ConnectionState
    {
        Undefined = -1,
        DoesNotExist,
        Open,
        Lost,
    }

    /// <summary>The states of a repository, as the view providers compare a connection's state with them.</summary>
    public static class RepositoryState
    {
        public const ConnectionState Open = ConnectionState.Open;
    }

    public class RepositoryConnectionServicePolicy : ServicePolicy
    {
        public RepositoryConnectionServicePolicy(ECPolicyEnforcement enforcement = ECPolicyEnforcement.MergeWithLowerPolicyEnforcement)
            : base(enforcement)
        {
        }

        public static class PolicyAssertionNames
        {
            public const string Openable = "Openable";
            public const string SupportsWindowsIntegratedAuthentication = "SupportsWindowsIntegratedAuthentication";
        }

        public PolicyAssertion Openable
        {
            get { return GetAssertionValue(PolicyAssertionNames.Openable); }
            set { SetAssertionValue(PolicyAssertionNames.Openable, value); }
        }

        public PolicyAssertion SupportsWindowsIntegratedAuthentication
        {
            get { return GetAssertionValue(PolicyAssertionNames.SupportsWindowsIntegratedAuthentication); }
            set { SetAssertionValue(PolicyAssertionNames.SupportsWindowsIntegratedAuthentication, value); }
        }
    }

    public class ConnectionFormatFieldInfo
    {
        public string ID { get; set; }
        public string DisplayName { get; set; }
        public bool IsCredential { get; set; }
        public bool IsRequired { get; set; }
        public bool IsAdvanced { get; set; }
        public bool Masked { get; set; }
        public bool AllowCustomValue { get; set; }
        public string[] Values { get; set; }
        public string[] DisplayValues { get; set; }
    }

    public class ConnectionFormatInfo
    {
        public ConnectionFormatFieldInfo[] Fields { get; set; }
    }

    /// <summary>The base of a plug-in's repository connection provider, which the framework loads.</summary>
    public abstract class RepositoryConnectionProvider
    {
        public abstract ECPluginIdentifier GetECPluginIdentifier(ECSession session);
        public abstract RepositoryConnection Open(ECSession session, string location, ConnectionInfo connectionInfo, IExtendedParameters extendedParameters);
        public abstract void Close(RepositoryConnection connection, IExtendedParameters extendedParameters);
        public abstract ConnectionState GetState(RepositoryConnection connection, IExtendedParameters extendedParameters);
        public abstract ICollection<RepositoryConnection> GetOpenConnections(ECSession session, IExtendedParameters extendedParameters);
        public abstract ICollection<RepositoryConnection> GetOpenConnections(ECSession session, RepositoryIdentifier repository, IExtendedParameters extendedParameters);
        public abstract ConnectionFormatInfo GetConnectionFormat(ECSession session, bool includeValues, IExtendedParameters extendedParameters);
        public abstract RepositoryIdentifier GetIdentifier(ECSession session, string location, IExtendedParameters extendedParameters);
        public abstract ICollection<RepositoryIdentifier> GetKnownRepositories(ECSession session, IExtendedParameters extendedParameters);

        public virtual RepositoryIdentifier Create(ECSession session, IECInstance propertiesInstance, IExtendedParameters extendedParameters)
        {
            throw new NotSupportedException();
        }

        public virtual ICollection<IECClass> GetCreationProperties(ECSession session, IExtendedParameters extendedParameters)
        {
            return new List<IECClass>();
        }

        public virtual void GetProviderPolicy(RepositoryConnectionServicePolicy policy, ICollection<string> policyAssertions, IExtendedParameters extendedParameters)
        {
        }

        public virtual void GetRepositoryPolicy(RepositoryConnectionServicePolicy policy, RepositoryIdentifier repositoryIdentifier, ICollection<string> policyAssertions, IExtendedParameters extendedParameters)
        {
        }

        public virtual void GetRepositoryConnectionPolicy(RepositoryConnectionServicePolicy policy, RepositoryConnection connection, ICollection<string> policyAssertions, IExtendedParameters extendedParameters)
        {
        }

        public virtual void GetClassPolicy(RepositoryConnectionServicePolicy policy, RepositoryConnection connection, IECClass ecClass, ICollection<string> policyAssertions, IExtendedParameters extendedParameters)
        {
        }

        public virtual void GetInstancePolicy(RepositoryConnectionServicePolicy policy, RepositoryConnection connection, IECInstance ecInstance, ICollection<string> policyAssertions, IExtendedParameters extendedParameters)
        {
        }

        public virtual void GetInstancePolicy(RepositoryConnectionServicePolicy policy, RepositoryConnection connection, ECTypedKey ecTypedKey, ICollection<string> policyAssertions, IExtendedParameters extendedParameters)
        {
        }
    }

    /// <summary>
    /// The framework's connection service: routes each call to the loaded provider whose plug-in id fits.
    /// </summary>
    public class RepositoryConnectionService
    {
        private static readonly List<RepositoryConnectionProvider> s_providers = new List<RepositoryConnectionProvider>();

        /// <summary>Loads a provider, as the framework does for each [ECExtension] provider it finds.</summary>
        public static void RegisterProvider(RepositoryConnectionProvider provider)
        {
            lock (s_providers)
                s_providers.Add(provider);
        }

        private static readonly List<RepositoryConnectionProvider> s_serverProviders = new List<RepositoryConnectionProvider>();

        /// <summary>Loads a provider into the DMS server's EC host, which the client reaches through RepositoryConnectionRemoteServiceProxy.</summary>
        public static void RegisterServerProvider(RepositoryConnectionProvider provider)
        {
            lock (s_serverProviders)
                s_serverProviders.Add(provider);
        }

        /// <summary>The providers of this host.</summary>
        protected virtual List<RepositoryConnectionProvider> Providers => s_providers;

        internal static List<RepositoryConnectionProvider> ServerProviders => s_serverProviders;

        private RepositoryConnectionProvider Find(ECSession session, string ecPluginId)
        {
            List<RepositoryConnectionProvider> providers = Providers;
            lock (providers)
            {
                RepositoryConnectionProvider provider = providers.Find(p => p.GetECPluginIdentifier(session).ECPluginID == ecPluginId);
                if (provider == null)
                    throw new InvalidOperationException("No repository connection provider for " + ecPluginId);
                return provider;
            }
        }

        public virtual RepositoryConnection Open(ECSession session, string ecPluginId, string location, ConnectionInfo connectionInfo, IExtendedParameters extendedParameters)
        {
            return Find(session, ecPluginId).Open(session, location, connectionInfo, extendedParameters);
        }

        public virtual void Close(RepositoryConnection connection, IExtendedParameters extendedParameters)
        {
            Find(connection.Session, connection.RepositoryIdentifier.ECPluginID).Close(connection, extendedParameters);
        }

        public virtual ConnectionState GetState(RepositoryConnection connection, IExtendedParameters extendedParameters)
        {
            return Find(connection.Session, connection.RepositoryIdentifier.ECPluginID).GetState(connection, extendedParameters);
        }

        public virtual ICollection<RepositoryConnection> GetOpenConnections(ECSession session, string ecPluginId, IExtendedParameters extendedParameters)
        {
            return Find(session, ecPluginId).GetOpenConnections(session, extendedParameters) ?? new List<RepositoryConnection>();
        }
    }

    /// <summary>
    /// The client's proxy of the DMS server's connection service: routes each call to the provider that the server's EC
    /// host loaded for the plug-in (the server runs in this process).
    /// </summary>
    public class RepositoryConnectionRemoteServiceProxy : RepositoryConnectionService
    {
        protected override List<RepositoryConnectionProvider> Providers => ServerProviders;

        /// <summary>Opens the connection in the server, and hands back its copy as the client receives it.</summary>
        public override RepositoryConnection Open(ECSession session, string ecPluginId, string location, ConnectionInfo connectionInfo, IExtendedParameters extendedParameters)
        {
            return base.Open(session, ecPluginId, location, connectionInfo, extendedParameters).CopyAcrossProcesses();
        }
    }

    public static class RepositoryConnectionServiceFactory
    {
        private static readonly RepositoryConnectionService s_service = new RepositoryConnectionService();

        public static RepositoryConnectionService GetService() => s_service;
    }

    /// <summary>A connection that is closed or lost.</summary>
    public class ClosedRepositoryException : Exception
    {
        public ClosedRepositoryException()
        {
        }

        public ClosedRepositoryException(string message) : base(message)
        {
        }

        public ClosedRepositoryException(ECSession session, RepositoryIdentifier repository)
            : this(session, repository, null)
        {
        }

        public ClosedRepositoryException(ECSession session, RepositoryIdentifier repository, ConnectionInfo connectionInfo, Exception innerException = null)
            : base("The repository connection is closed: " + repository?.Location, innerException)
        {
        }
    }
}
