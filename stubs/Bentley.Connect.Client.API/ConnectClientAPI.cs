// Stand-in for the sign-in client's API (Bentley.Connect.Client.API): a sign-in service, not rebuilt. Nobody is
// signed in and no project is known unless the caller that drives the stand-in (a test) signs a user in and adds
// the user's projects; the project picker, a window of the client, answers with the project set to choose.
using System;
using System.Collections.Generic;
using Bentley.Connect.Client.API.V1.Interface;

namespace Bentley.Connect.Client.API
{
    public class ConnectClientAPIException : Exception
    {
        public ConnectClientAPIException(string message) : base(message)
        {
            Detail = message;
        }

        /// <summary>
        /// The service's answer (JSON) that caused the exception
        /// </summary>
        public string Detail { get; private set; }
    }
}

namespace Bentley.Connect.Client.API.V1
{
    public partial class ConnectClientAPI
    {
        static readonly Dictionary<string, ProjectInfo> s_projects = new Dictionary<string, ProjectInfo>(StringComparer.OrdinalIgnoreCase);

        public static string SignedInUserId { get; private set; }
        public static string SignedInUserName { get; private set; }
        public static string SignedInUserFullName { get; private set; }

        /// <summary>
        /// Project that the project picker chooses (set by the caller that drives the stand-in)
        /// </summary>
        public static string ProjectToChoose { get; set; }

        public static void SignIn(string userId, string userName, string fullName)
        {
            SignedInUserId = userId;
            SignedInUserName = userName;
            SignedInUserFullName = fullName;
        }

        public static void SignOut()
        {
            SignedInUserId = SignedInUserName = SignedInUserFullName = null;
            s_projects.Clear();
            ProjectToChoose = null;
        }

        public static void AddProject(string id, string name, params KeyValuePair<string, string>[] properties)
        {
            s_projects[id] = new ProjectInfo(id, name, properties);
        }

        public bool IsLoggedIn() { return SignedInUserId != null; }

        /// <summary>
        /// The signed-in user; null when nobody is signed in
        /// </summary>
        public UserInformation GetUserInformation()
        {
            Guid id;
            if (!IsLoggedIn()) return null;
            return new UserInformation() { UserId = Guid.TryParse(SignedInUserId, out id) ? id : Guid.Empty, UserName = SignedInUserName, FullName = SignedInUserFullName };
        }

        public string GetSerializedDelegateSecurityToken(string relyingParty)
        {
            if (!IsLoggedIn()) throw new ConnectClientAPIException("No user is signed in");
            return "delegate:" + SignedInUserId + ":" + relyingParty;
        }

        public IProjectInfo GetProject(string projectId)
        {
            if (!IsLoggedIn()) throw new ConnectClientAPIException("No user is signed in");
            ProjectInfo project;
            return s_projects.TryGetValue(projectId, out project) ? project : null;
        }

        public IProjectProperty[] GetProjectProperties(string projectId)
        {
            ProjectInfo project = (ProjectInfo)GetProject(projectId);
            return project == null ? new IProjectProperty[0] : project.Properties.ToArray();
        }

        public bool SelectProject(string title, ref string projectId, ref string projectName)
        {
            if (!IsLoggedIn() || ProjectToChoose == null) return false;
            ProjectInfo project;
            if (!s_projects.TryGetValue(ProjectToChoose, out project)) return false;
            projectId = project.Id;
            projectName = project.Name;
            return true;
        }

        partial class ProjectInfo : IProjectInfo
        {
            public ProjectInfo(string id, string name, KeyValuePair<string, string>[] properties)
            {
                Id = id;
                Name = name;
                Properties = new List<IProjectProperty>();
                foreach (var p in properties) Properties.Add(new ProjectProperty() { Name = p.Key, Value = p.Value });
            }

            public string Id { get; private set; }
            public string Name { get; private set; }
            public List<IProjectProperty> Properties { get; private set; }
        }

        class ProjectProperty : IProjectProperty
        {
            public string Name { get; set; }
            public string Value { get; set; }
            public bool Display { get { return true; } }
        }
    }
}

namespace Bentley.Connect.Client.API.V1
{
    public class UserInformation
    {
        public Guid UserId { get; set; }
        public string UserName { get; set; }
        public string FullName { get; set; }
    }
}

namespace Bentley.Connect.Client.API.V1.Interface
{
    public interface IProjectProperty
    {
        string Name { get; }
        string Value { get; }
        bool Display { get; }
    }

    public partial interface IProjectInfo
    {
        string Id { get; }
        string Name { get; }
    }
}
