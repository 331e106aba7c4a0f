/*
 * Answers whether a connection is open and belongs to a given plugin. It asks a
 * RepositoryConnectionService that is fetched once and kept in a static field.
 */
using Bentley.EC.Persistence;
using Bentley.ECSystem.Repository;
using Bentley.Collections;
using Bentley.ECSystem;

namespace Bentley.ECOM.ProjectWiseProvider
    {
    public static class RepositoryHelper
    {
        static RepositoryConnectionService s_service;
        private static RepositoryConnectionService GetService()
            {
            if (s_service == null)
                {
                s_service = RepositoryConnectionServiceFactory.GetService();
                }
            return s_service;
            }

        public static bool IsConnectionSupported(ECPluginIdentifier pluginIdentified, RepositoryConnection connection)
            {
            // The plugin ids are compared first, and && skips the state query for a connection of
            // another plugin.
            return connection.RepositoryIdentifier.ECPluginID == pluginIdentified.ECPluginID && IsConnectionOpen(connection);
            }

        /// <summary>
        /// Only ConnectionState.Open counts as open; every other state gives false.
        /// </summary>
        public static bool IsConnectionOpen (RepositoryConnection connection)
            {
			ConnectionState state = GetService().GetState(connection, null);
			if (state == ConnectionState.Open)
                {
				return true;
                }
            return false;
            }
        }
    }
