using System;
using System.Linq;
using Bentley.Connect.Client.API.V1;
using Bentley.Connect.Client.API.V1.Interface;
using PwdiProjectPresentation.ProjectShare;

namespace PwdiProjectPresentation.ConnectClient
{
    public class SignInStatusChangedEventArgs : EventArgs
    {
        public bool Change { get; set; }
    }

    /// <summary>
    /// The presentation's one connection to the sign-in client: the signed-in user, the user's projects and their
    /// ProjectShare folders
    /// </summary>
    public class ConnectClient
    {
        public enum SelectMode
        {
            All,
            Associated
        }

        static readonly Lazy<ConnectClient> s_instance = new Lazy<ConnectClient>(() => new ConnectClient());
        readonly ConnectClientAPI m_api = new ConnectClientAPI();

        ConnectClient()
        {
        }

        public static ConnectClient Instance { get { return s_instance.Value; } }

        public event EventHandler<SignInStatusChangedEventArgs> SignInStatusChanged;

        /// <summary>
        /// Tells the listeners that the user signed in or out, or that the projects changed
        /// </summary>
        public void RaiseSignInStatusChanged(bool change)
        {
            if (SignInStatusChanged != null) SignInStatusChanged(this, new SignInStatusChangedEventArgs { Change = change });
        }

        /// <summary>
        /// Address of a CONNECT service by its name in the service discovery; null when it is not found
        /// </summary>
        public string GetBuddiUrl(string serviceName)
        {
            return Utils.ConnectServicesUtils.GetUriByBuddi($"{Utils.ConnectServicesUtils.BuddiUrl}/WebService/GetUrl?url={serviceName}&region=1").Result;
        }

        /// <summary>
        /// Name of the signed-in user; null when nobody is signed in
        /// </summary>
        public string CurrentUserName { get { return m_api.IsLoggedIn() ? ConnectClientAPI.SignedInUserName : null; } }

        public string CurrentUserFullName { get { return m_api.IsLoggedIn() ? ConnectClientAPI.SignedInUserFullName : null; } }

        public bool IsCurrentUserId(string userId)
        {
            return m_api.IsLoggedIn() && string.Equals(ConnectClientAPI.SignedInUserId, userId, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Lets the user choose one of the projects (the sign-in client's project picker)
        /// </summary>
        public bool ChooseProject(string title, uint mode, ref string projectId, ref string projectName)
        {
            return m_api.SelectProject(title, ref projectId, ref projectName);
        }

        public bool ChooseProject(string title, SelectMode mode, ref string projectId, ref string projectName, IntPtr owner)
        {
            return ChooseProject(title, (uint)mode, ref projectId, ref projectName);
        }

        public IProjectInfo GetProjectInfo(string projectId)
        {
            return m_api.IsLoggedIn() ? m_api.GetProject(projectId) : null;
        }

        public IProjectProperty[] GetProjectProperties(string projectId)
        {
            return m_api.IsLoggedIn() ? m_api.GetProjectProperties(projectId) : null;
        }

        public string GetSerializedDelegateSecurityToken(string relyingParty)
        {
            return m_api.GetSerializedDelegateSecurityToken(relyingParty);
        }

        /// <summary>
        /// Root folder of the project's share; null when the project is unknown
        /// </summary>
        public Folder GetProjectRoot(string projectId)
        {
            IProjectInfo project = GetProjectInfo(projectId);
            return project == null ? null : GetProjectRoot(projectId, project.Name);
        }

        /// <summary>
        /// Root folder of the project's share, under the project's name
        /// </summary>
        public Folder GetProjectRoot(string projectId, string projectName)
        {
            Guid id;
            if (!m_api.IsLoggedIn() || !Guid.TryParse(projectId, out id)) return null;
            return new Folder(projectId, m_api, id, projectName, null);
        }

        /// <summary>
        /// A folder of the project's share by its id; null when the share has no such folder
        /// </summary>
        public Folder GetParticularProjectFolder(string projectId, string folderId)
        {
            Guid id;
            if (GetProjectInfo(projectId) == null || !Guid.TryParse(folderId, out id) || !ProjectShareAPI.FolderExist(projectId, folderId)) return null;
            return new Folder(projectId, m_api, id, folderId, null);
        }

        /// <summary>
        /// A path whose first part is a project id, with the project's name in its place
        /// </summary>
        public string ResolveProjectIdToNameInPath(string path)
        {
            if (string.IsNullOrEmpty(path)) return path;
            string[] parts = path.Split(new[] { '/', '\\' }, 2);
            IProjectInfo project = GetProjectInfo(parts[0]);
            if (project == null) return path;
            return parts.Length > 1 ? project.Name + "/" + parts[1] : project.Name;
        }

        /// <summary>
        /// The address through which the signed-in user opens a web address of the portal
        /// </summary>
        public string GetA2PUrl(string url)
        {
            return url;
        }
    }
}
