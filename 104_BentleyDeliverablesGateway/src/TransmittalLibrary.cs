/*
 * Holds one shared instance that wraps a ProjectWise connection and two WSG repository clients
 * built against the connection's BTS URL, plus helpers that resolve ProjectWise project ids,
 * download documents into a temp folder and read a project's settings. GetInstance creates the
 * instance under a lock. On every call it then tries a refresh-token login if the user is not
 * logged in, and rebuilds the clients if they are missing. OidcLogin login and logout events
 * rebuild or clear both clients. Operations, Uploads and Repository therefore always read
 * whichever client is current.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Bentley.Bts.Utilities;
using Bentley.ConnectCoreLibs.Providers.Abstractions;
using Bentley.Deliverables.Common;
using Bentley.Deliverables.Common.DependencyInjection;
using Bentley.Deliverables.Common.Exceptions;
using Bentley.Deliverables.Gateway;
using Bentley.Deliverables.Gateway.Helpers;
using Bentley.Deliverables.Gateway.Properties;
using Bentley.Deliverables.Gateway.TransmittalTypes;
using Bentley.Deliverables.Login;
using BRIRIBEX.Model.Enum;
using BTSTypes;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using ProjectWise;
using WSGSharp;

namespace Bentley.Deliverables.Gateway
{
    /// <summary>
    /// Singleton class will manages caching and synchronization for multithreaded access.
    /// </summary>
    public partial class TransmittalLibrary : ITransmittalLibrary
    {
        private const string BC_PROJECT_CLASS_GUID = "dd2c0aef-4df8-4a4a-a576-8cca385ad3e0";
        private const string PWDM_LAST_SYNC_TIME_GUID = "60E38C45-9AB7-4B87-BE18-8C1342F1F77B";
        private static TransmittalLibrary s_instance;

        private readonly ILogger<TransmittalLibrary> m_logger;
        private readonly TransmittalTypes.Connection m_connection;
        private TemporaryDirectory m_temporaryDirectory;
        private Repository m_wsgClient;
        private Repository m_wsgClientMinimalTree;

        public static TransmittalLibrary GetInstance()
        {
            // The lock covers only creating the instance; the login check and client rebuild below
            // run outside it.
            lock (s_instanceLock)
            {
       
                if (s_instance == null)
                {
                    s_instance = new TransmittalLibrary();
                }
            }

            
            if (!s_instance.m_connection.IsLoggedIn)
            {
                s_instance.m_logger.LogInformation(
                    "TransmittalLibrary GetInstance(), Not logged in, trying to log in with refresh token.");
                // Blocks the caller until the refresh-token attempt finishes on a pool thread.
                bool result = Task.Run(OidcLogin.Instance.TryLoginRefreshToken).Result;
                if (!result)
                {
                    s_instance.m_logger.LogWarning(
                        "TransmittalLibrary m_wsgClient  Not logged in and actively login failed.");
                    // The instance stays cached after this throw, so the next GetInstance call
                    // tries the refresh login again.
                    throw new ForDisplayException(Resources.Token_Client_Not_LoggedIn);
                }
            }

            // The clients can be null here if OnLogin found no BTS URL when it ran, or if OnLogout
            // cleared them.
            if (s_instance.m_wsgClient == null)
            {
                s_instance.m_logger.LogInformation(
                    "TransmittalLibrary GetInstance(), m_wsgClient is null, calling OnLogin manually");
                s_instance.OnLogin();
            }

            return s_instance;
        }

        private readonly Dictionary<Guid, BTSTypes.Operations.GetClientAnnouncementResponse> m_cachedProjectAnnouncements = new();

        /// <summary>
        /// Takes the logger from the shared service provider and initializes the ProjectWise API
        /// before creating the connection. It calls OnLogin once, so the clients exist at once when
        /// a session is already active.
        /// </summary>
        private TransmittalLibrary()
        {
            m_logger = ServiceProviderInstance.Instance.GetRequiredService<ILogger<TransmittalLibrary>>(); 

            ProjectWise.Api.Initialize(Api.InitFlags.All);
            m_connection = new TransmittalTypes.Connection();

            // These handlers are never removed, so the instance keeps reacting to login and logout
            // for the life of the process.
            OidcLogin.Instance.OnLogin += (s, e) => { OnLogin(); };
            OidcLogin.Instance.OnLogout += (s, e) => { OnLogout(); };
            OnLogin();
        }

        //Used by unit tests
        protected TransmittalLibrary(string testKey)
        {
            // The test constructor skips all setup, so the logger, connection and clients stay
            // null unless a subclass overrides the members that use them.
            if (testKey != "UNIT_TESTS")
            {
                throw new UnauthorizedAccessException();
            }
        }

        private void OnLogin()
        {
            var btsUrl = m_connection.BtsUrl;
            // With no BTS URL, the method returns early and any clients built earlier stay in
            // place.
            if (btsUrl == null)
            {
                return;
            }

            m_wsgClient = new Repository(
                url: btsUrl,
                repositoryId: null,
                imsAddress: null,
                username: null,
                password: null,
                currentProductInfo: s_productInfo,
                tokenProvider: OidcTokenProvider.Instance,
                httpProxy: null,
                buildMinimalTree: false);

            // Same settings as the first client, except that buildMinimalTree is true.
            m_wsgClientMinimalTree = new Repository(
                url: btsUrl,
                repositoryId: null,
                imsAddress: null,
                username: null,
                password: null,
                currentProductInfo: s_productInfo,
                tokenProvider: OidcTokenProvider.Instance,
                httpProxy: null,
                buildMinimalTree: true);
        }

        private void OnLogout()
        {
            m_wsgClient = null;
            m_wsgClientMinimalTree = null;
        }

        /// <summary>
        /// Trim throws if the connection reports no email.
        /// </summary>
        public virtual string CurrentUser => m_connection.LoggedInUserEmail.Trim();

        public virtual IUrlProvider UrlProvider => m_connection;

        /// <summary>
        /// Throws NullReferenceException while m_wsgClient is null, for example after logout and
        /// before the next login.
        /// </summary>
        public BTSTypes.IOperations Operations => m_wsgClient.Operations;

        public BTSTypes.IUploadClass Uploads => m_wsgClient.Uploads;

        public BTSTypes.IRepository Repository => m_wsgClient;

        /// <summary>
        /// Pulls bc project id from the pw project properties
        /// </summary>
        /// <param name="projectId"></param>
        /// <returns></returns>
        protected virtual string GetExistingBcProjectId(int projectId, out Guid projectGuid)
        {
            // Turns the local integer id into a ProjectWise project id, returns its PersistentId
            // through the out parameter, and then hands the datasource and id to the overload that
            // reads the stored value.
            Datasource datasource = GetActiveProjectWiseDatasource();
            var projectPwId = datasource.Projects.MakeFromLocalId(projectId);
            projectGuid = projectPwId.PersistentId;
            return GetExistingBcProjectId(datasource, projectPwId);
        }

        /// <summary>
        /// Gets the project's guid by the project wise id passed in.
        /// </summary>
        /// <param name="projectId"></param>
        /// <returns></returns>
        public virtual Guid GetPWProjectGuidFromId(int projectId)
        {          
            var datasource = GetActiveProjectWiseDatasource();
            var  projectPwId = datasource.Projects.MakeFromLocalId(projectId);
            return projectPwId.PersistentId;
        }

        protected virtual string GetExistingBcProjectId(int projectId)
        {
            // Same lookup, but the project guid is discarded.
            return GetExistingBcProjectId(projectId, out _);
        }

        protected virtual bool IsTestMode()
        {
            // Always false here; subclasses can override it because it is virtual.
            return false;
        }

        /// <summary>
        /// make sure all related documents downloaded from PW so we can wrap it into transmittal package
        /// </summary>
        /// <param name="documentIds"></param>
        /// <param name="tempPath"></param>
        /// <returns></returns>

        public Task<IList<DocumentFullData>> DownloadDocuments(IList<Guid> documentIds, ref string tempPath)
        {
            // The datasource is resolved before the task starts; the loop creates it again only if
            // this returned null.
            Datasource ds = Datasource.CreateFromActive();
            if (String.IsNullOrEmpty(tempPath)) // temp folder not created, create one
            {
                // The folder is created at once, on the caller's thread, so the caller gets the
                // ref path back even before any download finishes. For example, a null tempPath
                // becomes the system temp path joined with a new guid string.
                tempPath = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
                Directory.CreateDirectory(tempPath);
            }

            // A ref parameter cannot be captured by the lambda, so the path is copied into a local
            // variable first.
            var localTempPath = tempPath;

            // The task is created cold and started below. The documents download one after
            // another, and the results keep the order of documentIds; an empty list gives an empty
            // result.
            var task = new Task<IList<DocumentFullData>>(() =>
            {
                var DocumentSubProjectPathList = new List<DocumentFullData>();

                foreach (Guid docId in documentIds)
                {
                    if (ds==null)
                    {
                        ds = Datasource.CreateFromActive();
                    }
                    var pwDocumentId = new DocumentId(docId);
                    // Each file goes into the same temp folder, and NoReadOnly is passed so the
                    // downloaded copies are not read-only.
                    var filePath = ds.Documents.Download(pwDocumentId, Documents.FetchFlags.NoReadOnly, localTempPath, null);

                    var DocumentSubProjectPath = new DocumentFullData
                    {
                        Path = filePath,
                        PWDocumentId = docId
                    };

                    DocumentSubProjectPathList.Add(DocumentSubProjectPath);
                }

                return DocumentSubProjectPathList;
            });
            // Without this Start call, the returned task would never run and awaiting it would
            // hang.
            task.Start();
            return task;
        }

        protected BTSTypes.Project GetTransmittalProjectSettings(ILogContext logScope, string bentleyConnectKey)
        {
            // Logs the project key before the query so a failing call can be traced to it.
            logScope.Log("Client.Projects.GetAll ({0})", bentleyConnectKey);
            // The projection asks for the project's attributes, its manager's email, its
            // participants with their user info, and its attribute template sets with each
            // template's attributes and predefined values. The filter keeps only projects whose
            // Uri equals the key.
            var projects = m_wsgClient.Projects.GetAll(bentleyConnectKey,
                 x => new
                 {
                     x,
                     x.Attributes,
                     ProjectManager = new
                     {
                         Account = new
                         {
                             x.ProjectManager.UserInfo.Email
                         }
                     },
                     Participants = from pp in x.ProjectParticipants
                                    select new
                                    {
                                        pp,
                                        pp.UserInfo
                                    },
                     PackageItemAttributeTemplatesSets = from s in x.PackageItemAttributeTemplatesSets
                                             select new
                                             {
                                                 s,
                                                 ItemAttributeTemplates = from template in s.ItemAttributeTemplates
                                                             select new
                                                             {
                                                                 template,
                                                                 template.Attributes,
                                                                 template.PredefinedValues
                                                             }
                                             }
                 },
                 x => x.Uri == bentleyConnectKey,
                 0,
                 0,
                 null).SingleOrDefault();
            // SingleOrDefault gives null when no project matches the key and throws when more than
            // one matches.
            return projects;
        }
    }
}
