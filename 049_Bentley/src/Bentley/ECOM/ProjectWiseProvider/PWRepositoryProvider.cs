/*
 * Keeps, for each session, the list of repository connections this provider has opened, stored in
 * the session as a PWRepositoryContext. Connection state and open-connection queries are answered
 * from that list. OnConnectionOpened adds to it and creates the context on first use, and
 * OnConnectionClosed removes from it. When EventCallback sees the session close or expire,
 * OnSessionEnded closes each listed connection of this plugin. Policy requests pass from instance
 * to class to connection to repository to provider level; the connection level also reports
 * whether the current user may change a password.
 */
using System;
using System.Collections;
using System.Collections.Generic;

using Bentley.ECOM.PWProvider;

using Bentley.ECSystem;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.Instance;
using Bentley.EC.Plugin;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.ECSystem.Identity;
using Bentley.ECSystem.Extensibility;
using Bentley.EC.Presentation.Image;
using Bentley.Collections;
using Bentley.Exceptions;


namespace Bentley.ECOM.ProjectWiseProvider
	{
    //=====================================================================
    //	PWRepositoryProvider implements the ECProvider interface by 
    //	programatically defining each function as part of the PWRepositoryProvider.
    //===========
	public abstract class PWRepositoryProvider : RepositoryConnectionProvider, IEventHookHandler
        {
        /// <summary>
        /// One instance per session, created in OnConnectionOpened. The list keeps connections in
        /// the order they were added, and readers filter it by plugin id.
        /// </summary>
        private class PWRepositoryContext : NamedValueAccessor<PWRepositoryContext, PWRepositoryContext>
            {
            private List<RepositoryConnection> m_connectionList = new List<RepositoryConnection>();
            /// <summary>
            /// A null plugin id returns every stored connection. The result is a new list, so
            /// removing entries from the stored list does not disturb a caller walking the result.
            /// </summary>
            public List<RepositoryConnection> GetConnectionList (ECPluginIdentifier pluginId)
                {
                List<RepositoryConnection> connections = new List<RepositoryConnection>(m_connectionList.Count);
                foreach (RepositoryConnection conn in m_connectionList)
                    {
                    if (pluginId == null || pluginId.ECPluginID == conn.RepositoryIdentifier.ECPluginID)
                        {
                        connections.Add(conn);
                        }
                    }
                return connections;
                }
           
            public bool ContainsConnection(RepositoryConnection connection)
                {
                return m_connectionList.Contains(connection);
                }

            /// <summary>
            /// No duplicate check is made, so a connection added twice is listed twice and needs
            /// two removals.
            /// </summary>
            public void AddConnection (RepositoryConnection connection)
                {
                m_connectionList.Add(connection);
                }
            
            /// <summary>
            /// Removes only the first entry that compares equal with ==; a connection not in the
            /// list is ignored.
            /// </summary>
            public void RemoveConnection(RepositoryConnection connection)
                {
                for (int i = 0; i < m_connectionList.Count; i++)
                    {
                    if (m_connectionList[i] == connection)
                        {
                        m_connectionList.RemoveAt(i);
                        break;
                        }
                    }
                }
            }


        /// <summary>
        /// Reports Open only when the session holds a context that lists the connection. Every
        /// other case, including a session with no context, gives DoesNotExist rather than a closed
        /// state.
        /// </summary>
        protected static ConnectionState GetCachedState(RepositoryConnection connection)
            {
            if (connection == null)
                {
                //should never happen
                throw ThrowingPolicy.Apply(new ArgumentNullException("connection"));
                }

            PWRepositoryContext context = null;
            // TryGetFrom leaves context null when nothing was stored in the session, which the
            // check below treats as not open.
            NamedValueAccessor<PWRepositoryContext, PWRepositoryContext>.TryGetFrom(connection.Session, out context);
            if (context != null && context.ContainsConnection(connection))
            	return ConnectionState.Open;

            return ConnectionState.DoesNotExist;
            }
        /// <summary>
        /// Drops the connection from its own session's list, the same step OnConnectionClosed
        /// takes.
        /// </summary>
        protected static void RemoveCachedConnection(RepositoryConnection connection)
            {
            if (connection == null)
                {
                //should never happen
                throw ThrowingPolicy.Apply(new ArgumentNullException("connection"));
                }

            PWRepositoryContext context = null;
            NamedValueAccessor<PWRepositoryContext, PWRepositoryContext>.TryGetFrom(connection.Session, out context);

            context.RemoveConnection(connection);
            }

		/// <summary>
		/// This id is the filter applied to every stored list, so connections of other plugins kept
		/// in the same session are never reported or closed here.
		/// </summary>
		public override ECPluginIdentifier GetECPluginIdentifier(ECSession session)
			{
			return Utility.GetECPluginIdentifier(session);
			}

        /// <summary>
        /// The state comes only from the session list, not from the connection object itself.
        /// </summary>
        public override ConnectionState GetState(RepositoryConnection connection, IExtendedParameters contextData)
            {
            if (connection == null)
                {
                //should never happen
                throw new ArgumentNullException("connection");
                }
            return GetConnectionState(connection);
            }
        /// <summary>The state of a connection that this provider opened and has not closed.</summary>
        public const ConnectionState Opened = ConnectionState.Open;

        /// <summary>
        /// Static, so code without a provider instance can ask the same cached-state question.
        /// </summary>
        public static ConnectionState GetConnectionState(RepositoryConnection connection)
            {
            return GetCachedState(connection);
            }
        
        /// <summary>
        /// Returns null when no connection was ever opened in the session. When a context exists
        /// but holds no connection of this plugin, it returns an empty list.
        /// </summary>
        public override ICollection<RepositoryConnection> GetOpenConnections(ECSession session, IExtendedParameters contextData)
            {
            if (session == null)
                {
                throw ThrowingPolicy.Apply(new ArgumentNullException("session"));
                }

            PWRepositoryContext context = null;
            NamedValueAccessor<PWRepositoryContext, PWRepositoryContext>.TryGetFrom(session, out context);

            if (context == null)
                return null;
            
            return context.GetConnectionList(GetECPluginIdentifier(session));
            }
        /// <summary>
        /// Narrows this plugin's connections to those whose RepositoryIdentifier equals the given
        /// one. Unlike the other overload, it returns null rather than an empty list when none
        /// match.
        /// </summary>
        public override ICollection<RepositoryConnection> GetOpenConnections(ECSession session, RepositoryIdentifier repository, IExtendedParameters contextData)
            {
            if (session == null)
                {
                throw ThrowingPolicy.Apply(new ArgumentNullException("session"));
                }

            PWRepositoryContext context = null;
            NamedValueAccessor<PWRepositoryContext, PWRepositoryContext>.TryGetFrom(session, out context);

            if (context == null)
                return null;
            List<RepositoryConnection> allConnections = context.GetConnectionList(GetECPluginIdentifier(session));
            List<RepositoryConnection> connections = new List<RepositoryConnection>();
            foreach (RepositoryConnection rc in allConnections)
                {
                if (rc.RepositoryIdentifier.Equals(repository))
                    {
                    connections.Add(rc);
                    }
                }
            if (connections.Count == 0)
                return null;
            
            return connections;
            }
        
        /// <summary>
        /// Returns true when the session already holds a connection of this plugin to the same
        /// location whose "username" field value equals the one being opened, for example a second
        /// open of one location by the same user. A connection lacking that field on either side
        /// never matches, and a session with no context gives false.
        /// </summary>
        protected virtual bool OnPreOpenCheck(ECSession session, string location, ConnectionInfo connectionInfo, IExtendedParameters contextData)
            {
            if (session == null)
                {
                throw ThrowingPolicy.Apply(new ArgumentNullException("session"));
                }

            if (location == null)
                {
                throw ThrowingPolicy.Apply(new ArgumentNullException("location"));
                }

            PWRepositoryContext context = null;
            NamedValueAccessor<PWRepositoryContext, PWRepositoryContext>.TryGetFrom(session, out context);
            if (context == null)
                return false;
            List<RepositoryConnection> Connections = context.GetConnectionList(GetECPluginIdentifier(session));
            foreach (RepositoryConnection conn in Connections)
                {

                // Location is compared with !=, so only an exact match is considered.
                if (conn.RepositoryIdentifier.Location != location)
					continue;
                ConnectionFieldInfo cfi1 = connectionInfo.GetField("username");
                ConnectionFieldInfo cfi2 = conn.ConnectionInfo.GetField("username");

                if (cfi1 != null && cfi2 != null)
                    {
                    if (cfi1.Value == cfi2.Value)
                        return true;
                    }
                }
            return false;
            }

        /// <summary>
        /// Must run for each opened connection, because GetState, GetOpenConnections and
        /// OnSessionEnded see only what is added here.
        /// </summary>
        protected virtual void OnConnectionOpened(ECSession session, RepositoryConnection connection)
            {
            PWRepositoryContext context = null;
            NamedValueAccessor<PWRepositoryContext, PWRepositoryContext>.TryGetFrom(session, out context);

            if (context == null)
                {
                context = new PWRepositoryContext();
                NamedValueAccessor<PWRepositoryContext, PWRepositoryContext>.SetIn(session, context);
                }

            context.AddConnection(connection);
            }

		/// <summary>
		/// Sets only the Openable and SupportsWindowsIntegratedAuthentication assertions, both as
		/// supported. Any other requested name is left as it already is in the policy.
		/// </summary>
		override public void GetProviderPolicy(RepositoryConnectionServicePolicy policy, ICollection<string> policyAssertions, IExtendedParameters contextData)
			{
			foreach (string assertion in policyAssertions)
				{
				if (assertion == RepositoryConnectionServicePolicy.PolicyAssertionNames.Openable)
					{
                    policy.Openable = new PolicyAssertion(true);
					}
                else if (assertion == RepositoryConnectionServicePolicy.PolicyAssertionNames.SupportsWindowsIntegratedAuthentication)
                    {
                    policy.SupportsWindowsIntegratedAuthentication = new PolicyAssertion(true);
                    }
				}
			}
		/// <summary>
		/// Repositories of other plugins are left untouched; for this plugin, the answer is the
		/// provider-level one.
		/// </summary>
		override public void GetRepositoryPolicy(RepositoryConnectionServicePolicy policy, RepositoryIdentifier repositoryIdentifier, ICollection<string> policyAssertions, IExtendedParameters contextData)
			{
            if (repositoryIdentifier.ECPluginID != GetECPluginIdentifier(null).ECPluginID)
				{
				return;
				}
			GetProviderPolicy(policy, policyAssertions, contextData);
			}

		override public void GetRepositoryConnectionPolicy(RepositoryConnectionServicePolicy policy, RepositoryConnection connection, ICollection<string> policyAssertions, IExtendedParameters contextData)
			{
            // Does nothing unless the connection belongs to this plugin and the connection service
            // reports it open.
            if (!RepositoryHelper.IsConnectionSupported(GetECPluginIdentifier(connection.Session), connection))
				{
				return;
				}

            // If the caller's policy is not set to override lower enforcement, answers are
            // gathered in a fresh override policy and merged at the end with
            // AcquireOptInPolicyAssertions. Otherwise they are written straight into the caller's
            // policy.
            bool mergeIn = (policy.PolicyEnforcement != ECPolicyEnforcement.OverrideLowerPolicyEnforcement);
            RepositoryConnectionServicePolicy repoPolicy = mergeIn ? new RepositoryConnectionServicePolicy(ECPolicyEnforcement.OverrideLowerPolicyEnforcement) : policy;

            // The repository-level answers go into the caller's policy, not into repoPolicy.
            GetRepositoryPolicy(policy, connection.RepositoryIdentifier, policyAssertions, contextData);

			foreach (string assertion in policyAssertions)
				{
                // An assertion already in repoPolicy and marked unsupported is not computed again;
                // one that is absent or supported is.
                if (!repoPolicy.ContainsAssertionValue(assertion) || repoPolicy.GetAssertionValue(assertion).Supported)
                    {
                switch (assertion)
					    {
					    case "CanChangePassword":
						    // CanChangePassword looks up the current user's DMSUser record by
						    // instance id. It uses the Bentley_DMS schema at exactly version 1.0
						    // and reads only the Type property of the first result row.
						    PersistenceService service = PersistenceServiceFactory.GetService();
						    IECSchema schema = service.LocateSchema (connection, "Bentley_DMS", 1, 0, SchemaMatchType.Exact);
                            ECQuery query = QueryHelper.CreateQuery(schema, "DMSUser");
                            UserSettings user = UserSettings.GetInstance(connection);
                            ECQueryHelper.WhereExpressions(query, new ECInstanceIdExpression(new string[] { user.UserId }));
                            ECQueryHelper.SelectProperties(query, "Type");
                            
                            string type = null;
                            using(Bentley.EC.Persistence.QueryResults results = service.ExecuteQuery(connection, query, -1))
                                type = results[0]["Type"].StringValue;

						    // The assertion is supported only when Type is exactly "D"; any other
						    // value makes it unsupported.
						    repoPolicy.SetAssertionValue(assertion, new PolicyAssertion(type == "D"));
						    break;
					    }
                    }
				}
            // Merging happens only when the answers were gathered in the separate policy.
            if (mergeIn)
                policy.AcquireOptInPolicyAssertions(repoPolicy);
			}

		override public void GetClassPolicy(RepositoryConnectionServicePolicy policy, RepositoryConnection connection, IECClass ecClass, ICollection<string> policyAssertions, IExtendedParameters contextData)
			{
			// The class is not consulted, so the class policy equals the connection policy.
			GetRepositoryConnectionPolicy(policy, connection, policyAssertions, contextData);
			}

		override public void GetInstancePolicy(RepositoryConnectionServicePolicy policy, RepositoryConnection connection, IECInstance ecInstance, ICollection<string> policyAssertions, IExtendedParameters contextData)
			{
			// Resolves to the instance's class and then to the class policy.
			GetClassPolicy(policy, connection, ecInstance.ClassDefinition, policyAssertions, contextData);
			}

		override public void GetInstancePolicy(RepositoryConnectionServicePolicy policy, RepositoryConnection connection, ECTypedKey ecTypedKey, ICollection<string> policyAssertions, IExtendedParameters contextData)
			{
			PersistenceService service = PersistenceServiceFactory.GetService();
            // Finds the class by the key's schema and class names, asking for schema version 1.0
            // with latest read-compatible matching, and then applies the class policy.
            IECSchema schema = service.LocateSchema(connection, ecTypedKey.SchemaName, 1, 0, SchemaMatchType.LatestReadCompatible);
			IECClass ecClass = schema.GetClass(ecTypedKey.ClassName);
			GetClassPolicy(policy, connection, ecClass, policyAssertions, contextData);
			}

        /// <summary>
        /// Skips a null or already expired session. Otherwise it closes each listed connection of
        /// this plugin through the RepositoryConnectionService, walking a copy of the list.
        /// </summary>
        protected virtual void OnSessionEnded(ECSession session)
            {
            if (session == null || session.Expired)
                return;
            PWRepositoryContext context = null;
            NamedValueAccessor<PWRepositoryContext, PWRepositoryContext>.TryGetFrom(session, out context);
    
            if (context == null)
                return;

            RepositoryConnectionService service = RepositoryConnectionServiceFactory.GetService();
            List<RepositoryConnection> Connections = context.GetConnectionList(GetECPluginIdentifier(session));
            foreach (RepositoryConnection conn in Connections)
                {
                service.Close(conn, null);
                }
            }
        protected virtual void OnInitialize()
            {
            }

        protected virtual void OnUnInitialize()
            {
            }

        protected virtual void OnConnectionClosed(RepositoryConnection connection)
            {
            PWRepositoryContext context = null;
            // The session must already hold a context, which OnConnectionOpened creates for the
            // first opened connection.
            NamedValueAccessor<PWRepositoryContext, PWRepositoryContext>.TryGetFrom(connection.Session, out context);
            context.RemoveConnection(connection);
            }

        /// <summary>
        /// Subscribes the provider to extension directory events and session events, the two
        /// applications EventCallback handles.
        /// </summary>
        virtual public string[] ApplicationTypes
            {
            get { return new string[] { ExtensionDirectoryEvent.APPLICATION, SessionEvent.APPLICATION }; }
            }

        /// <summary>
        /// Returns true for the four handled hooks and false for anything else; returnCode is never
        /// changed.
        /// </summary>
        virtual public bool EventCallback(String application, int hookCode, object args, ref int returnCode)
            {
            if (application.Equals(ExtensionDirectoryEvent.APPLICATION))
		        {
                switch (hookCode)
		        {
                case ExtensionDirectoryEvent.INITIALIZE:
                    OnInitialize();
                    return true;
                case ExtensionDirectoryEvent.UNINITIALIZE:
                    OnUnInitialize();
                    return true;
		        }
		        }

            if (application.Equals(SessionEvent.APPLICATION))
                {
                switch (hookCode)
                    {
                    case SessionEvent.SESSIONCLOSING:
                        // When the session closes, its connections are ended only if the session
                        // has not expired.
                        SessionClosingEvent closedArgs = (SessionClosingEvent)args;
                        if (!closedArgs.Session.Expired)
                            OnSessionEnded(closedArgs.Session);
                        return true;
                    case SessionEvent.SESSIONEXPIRED:
                        // On expiry, OnSessionEnded is called directly, but it returns early once
                        // the session reports Expired. It therefore acts only if that flag is not
                        // yet set when this pre-event arrives.
                        SessionExpiredPreEvent expiredArgs = (SessionExpiredPreEvent)args;
                        OnSessionEnded(expiredArgs.Session);
                        return true;
                    }
                }
            
            return false;
            }
    
        }
    }
