/*
 * Links a ProjectWise datasource to a repository client built from the connection's BTS URL. It
 * uses that link to read linked project settings and to write back missing link attributes. The
 * client is rebuilt on each login event and dropped on logout, so callers go through GetInstance,
 * which restores it when null. Reading settings resolves the local ProjectWise project and its
 * connected key, queries the repository with a projection of related data, and passes the result
 * to a translator.
 */
using BTSTypes;
using ProjectWise.SqlQuery;
using System;
using System.Collections.Generic;
using System.Linq.Expressions;
using TransmittalLib.Helpers;
using TransmittalTypes;
using WSGSharp;
using System.Linq;

namespace TransmittalLib
{
    public partial class TransmittalLibrary
    {
        private const string BCProjectClassGuid = "dd2c0aef-4df8-4a4a-a576-8cca385ad3e0";

        /// <summary>
        /// Lazily created shared instance; creation runs under InstanceLock so concurrent first
        /// calls build only one.
        /// </summary>
        private static TransmittalLibrary Instance;
        private readonly Connection Connection;
        /// <summary>
        /// Replaced on login and set to null on logout, so members that use it rely on GetInstance
        /// having rebuilt it.
        /// </summary>
        private Repository WsgClient;


        public static TransmittalLibrary GetInstance()
        {
            return GetInstance(true);
        }

        public static TransmittalLibrary GetInstance(bool ensureSignedIntoConnect)
        {
            lock (InstanceLock)
            {
                if (Instance == null)
                    Instance = new TransmittalLibrary();
            }

            // With ensureSignedIntoConnect false the sign-in check is skipped, but the client is
            // still rebuilt below if it is null.
            if (ensureSignedIntoConnect && !Instance.Connection.IsLoggedIn)
                throw new Exception(ProjectWise.Deliverables.Management.Client.Managed.Properties.Resources.Connection_Client_Not_LoggedIn);

            if (Instance.WsgClient == null)
                Instance.OnLogin();

            return Instance;
        }

        private TransmittalLibrary()
        {
            // The API is initialised in no-UI mode before any Connection is created.
            ProjectWise.Api.Initialize(ProjectWise.Api.InitFlags.NoUi);

            Connection = new Connection();
            // These subscriptions keep WsgClient in step with the connection's login state.
            Connection.OnLogin += OnLogin;
            Connection.OnLogout += OnLogout;

            WsgClient = new Repository(Connection.BtsUrl);
        }

        private void OnLogin()
        {
            WsgClient = new Repository(Connection.BtsUrl);
        }

        private void OnLogout()
        {
            WsgClient = null;
        }

        public string CurrentUser
        {
            get { return Connection.LoggedInUserEmail; }
        }

        public IUrlProvider UrlProvider
        {
            get { return Connection; }
        }

        public PWProjectInfo GetProjectSettingsInformation(int projectId)
        {
            var ds = ProjectWise.Datasource.CreateFromActive();
            var pwProject = ds.Projects.MakeFromLocalId(projectId);
            string bcKey = GetExistingBCProjectId(ds, pwProject);

            // The projection names the related data the query returns: attributes, numbering and
            // notification settings, purposes with their responses, manager and controller emails,
            // and participants with their accounts. Filtering on BentleyConnectKey with
            // SingleOrDefault gives null when nothing matches and throws when more than one does.
            var bcProject = WsgClient.Projects.GetAll(bcKey, x =>
                new
                {
                    x,
                    x.Attributes,
                    x.NumberingSettings,
                    x.NotificationSettings,
                    Purposes = x.Purposes.Select(p => new
                    {
                        p,
                        p.Responses
                    }),
                    ProjectManager = new
                    {
                        Account = new
                        {
                            x.ProjectManager.Account.Email
                        }
                    },
                    DocumentController = new
                    {
                        Account = new
                        {
                            x.DocumentController.Account.Email
                        }
                    },
                    Participants = x.ProjectParticipants.Select(pp => new
                    {
                        pp,
                        pp.Account
                    })
                }, x => x.BentleyConnectKey == bcKey).SingleOrDefault();

            if (bcProject == null)
                throw new Exception(ProjectWise.Deliverables.Management.Client.Managed.Properties.Resources.ErrorProjectNotFound);

            return TransmittalLib.Helpers.ProjectInfoTranslator.ReadProjectInfo(bcProject, CurrentUser, pwProject);

        }

        private void AddMissingAttributes(ProjectWise.Datasource ds, string bcKey, string pwUri, Guid projectId, Guid linkedprojectID, ProjectWise.ProjectId pwProjectId)
        {
            // Stops when the connected project is already linked to a different ProjectWise
            // project, so an existing link is never overwritten.
            if (System.Guid.Empty != linkedprojectID && pwProjectId.PersistentId != linkedprojectID)
                return;

            // Both the URI and the link are already present, so there is nothing to add.
            if (!string.IsNullOrEmpty(pwUri) && System.Guid.Empty != linkedprojectID)
                return;

            // Past the two checks at least one request is always added. An empty linked id adds
            // PW_PROJ_ID. Otherwise the link matches and pwUri was empty, which adds PW_PROJ_URI.
            // For example, an empty linked id with pwUri set sends only PW_PROJ_ID.
            List<ICrudRequestMessage> requestMsg = new List<ICrudRequestMessage>();
            if (string.IsNullOrEmpty(pwUri))
            {
                var pwUriVal = new ProjectWise.Moniker(ds, pwProjectId).ToString();
                
                // Add missing PW_PROJ_URI attribute on the Bentley Connect project
                BTSTypes.Attribute attributePwProjUri = new BTSTypes.Attribute(pwUriVal)
                {
                    Name = "PW_PROJ_URI"
                };
                requestMsg.Add(WsgClient.ProjectAttributes.CreateRequest(bcKey, attributePwProjUri.Name, attributePwProjUri.DataType, attributePwProjUri.Value, projectId));
            }

            if (System.Guid.Empty == linkedprojectID)
            {
                // Add missing PW_PROJ_ID attribute on the Bentley Connect project
                BTSTypes.Attribute attributePwProjId = new BTSTypes.Attribute(pwProjectId.PersistentId.ToString())
                {
                    Name = "PW_PROJ_ID"
                };
                requestMsg.Add(WsgClient.ProjectAttributes.CreateRequest(bcKey, attributePwProjId.Name, attributePwProjId.DataType, attributePwProjId.Value, projectId));
            }

            // The collected attribute creations go out together as one multipart request.
            WsgClient.ExecuteMultipartRequest(requestMsg);
        }

    }
}
