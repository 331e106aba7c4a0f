/*
 * Gives the issues code one shared ConnectClientAPI through a lazily created singleton. The
 * user-name properties return null when nobody is signed in.
 */
using System;
using Bentley.Connect.Client.API.V1;

namespace IssuesResolution
{
    /// <summary>
    /// The issues palette's connection to the sign-in client
    /// </summary>
    public class ConnectClient
    {
        /// <summary>
        /// Lazy's default mode is thread-safe, so the first Instance read creates the only
        /// instance.
        /// </summary>
        private static readonly Lazy<ConnectClient> s_instance = new Lazy<ConnectClient>(() => new ConnectClient());
        private readonly ConnectClientAPI _api = new ConnectClientAPI();

        private ConnectClient()
        {
        }

        public static ConnectClient Instance { get { return s_instance.Value; } }

        /// <summary>
        /// Each read calls IsLoggedIn and then GetUserInformation again; nothing is cached.
        /// </summary>
        public string CurrentUserName { get { return _api.IsLoggedIn() ? _api.GetUserInformation().UserName : null; } }

        public string CurrentUserFullName { get { return _api.IsLoggedIn() ? _api.GetUserInformation().FullName : null; } }

        public string GetBuddiUrl(string name)
        {
            return _api.GetBuddiUrl(name);
        }
    }
}
