// Stand-in for the sign-in client's project recommendation API (Bentley.Recommendation.API.V1): the project chooser
// and project look-up answer from the sign-in client's stand-in (Bentley.Connect.Client.API.V1.ConnectClientAPI):
// nobody signed in -> NotLoggedInException; the chooser picks ConnectClientAPI.ProjectToChoose, else it is cancelled
// (a ProjectInfo with an empty ID), as the client's window does when the user cancels.
using System;
using System.Linq;
using Bentley.Connect.Client.API.V1;

namespace Bentley.Recommendation.API.V1
{
    public struct ProjectInfo
    {
        public Guid ID { get; set; }
        public string Name { get; set; }
        public string Number { get; set; }
    }

    public class ClientNotRunningException : Exception { }
    public class NotLoggedInException : Exception { }
    public class ClientNotInstalledException : Exception { }
    public class ServiceNotResponsiveException : Exception { }

    public static class Service
    {
        public class Behavior
        {
            public bool AutoStartConnectClient { get; set; }
            public bool PromptForLogin { get; set; }
        }

        public static ProjectInfo RunProjectChooser(int gprProductId, Guid initialProjectId, IntPtr ownerWindow, string culture, string title, string subtitle, Behavior behavior)
        {
            using (var client = Connect())
            {
                string id = null, name = null;
                if (!client.SelectProject(title, ref id, ref name))
                    return new ProjectInfo();
                return GetProjectInfo(Guid.Parse(id), culture, behavior);
            }
        }

        public static ProjectInfo GetProjectInfo(Guid projectId, string culture, Behavior behavior)
        {
            using (var client = Connect())
            {
                var project = client.GetProject(projectId.ToString());
                if (project == null)
                    throw new ArgumentException("Unknown project " + projectId);
                var number = client.GetProjectProperties(project.Id).FirstOrDefault(p => p.Name == "Number");
                return new ProjectInfo { ID = projectId, Name = project.Name, Number = number == null ? null : number.Value };
            }
        }

        static ConnectClientAPI Connect()
        {
            var client = new ConnectClientAPI();
            if (!client.IsRunning())
                throw new ClientNotRunningException();
            if (!client.IsLoggedIn())
                throw new NotLoggedInException();
            return client;
        }
    }
}
