/*
 * Keeps one lazily created instance that links a login connection to two repository clients. The
 * private constructor initializes the API with a local provider, subscribes to the connection's
 * login and logout events, and tries to build the clients at once. GetInstance creates that
 * instance under a lock, retries the client build if it has not happened yet, and throws rather
 * than return an instance without a main client. The two clients share one routing proxy and
 * differ only in their final constructor flag. The project-id helpers turn a local project id into
 * a project object through the active datasource.
 */
using System;
using System.Linq;
using Bentley.WSGClient;
using BTSTypes = BTS.Client.V1.ProjectWise.V3_0.AdditionalServices.Common.BTSTypes;
using Connect = BTS.Client.V1.ProjectWise.V3_0.AdditionalServices.Common.Connect;
using ProjectWise.Deliverables.Management.Client.Managed.Helpers;
using ProjectWise.Deliverables.Management.Client.Managed.Properties;
using ProjectWise.Deliverables.Management.Client.Managed.Query;
using ProjectWise.Deliverables.Management.Client.Managed.RefHealing;
using ProjectWise.SqlQuery;
using ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes;
using Newtonsoft.Json.Linq;
using BTS.ModelAPI;
using BTS.Utilities;
using BTS.Services.Connection;
using ProjectWise.ProjectWiseUtilities.Logging;

namespace ProjectWise.Deliverables.Management.Client.Managed
{
    public partial class TransmittalLibrary
    {
        #region Data Members

        // Holds the one instance of this class, lazy loaded under a lock
        static TransmittalLibrary s_instance;

        // Class which holds all connection information for the API
        readonly Connection m_connection;
        
        /// <summary>
        /// Main client. It stays null until OnLogin finds a base address, and OnLogout resets it to
        /// null; GetInstance reads null as "not ready".
        /// </summary>
        BTSTypes.Repository m_wsgClient;
        /// <summary>
        /// Built like m_wsgClient but with the last flag set to true. OnLogout does not clear it,
        /// so it can outlive the main client.
        /// </summary>
        BTSTypes.Repository m_wsgClientMinimalTree;


        private const string BC_PROJECT_CLASS_GUID = "dd2c0aef-4df8-4a4a-a576-8cca385ad3e0";
        private const string PWDM_LAST_SYNC_TIME_GUID = "60E38C45-9AB7-4B87-BE18-8C1342F1F77B";

        #endregion

        #region Public Interface

        public static TransmittalLibrary GetInstance()
        {
            // Requires a logged-in connection by default, so callers get an exception instead of
            // an instance with no login.
            return GetInstance(true);
        }

        // Returns the one instance of this class, lazy loaded under a lock
        public static TransmittalLibrary GetInstance(bool ensureSignedIntoConnect)
        {
            // The lock covers only creation; the login checks below run outside it.
            lock (s_instanceLock)
            {
                if (s_instance == null)
                {
                    s_instance = new TransmittalLibrary();
                }
            }

            // This check runs before the OnLogin retry, so when ensureSignedIntoConnect is false a
            // logged-out connection still gets a retry.
            if (ensureSignedIntoConnect && !s_instance.m_connection.IsLoggedIn)
                throw new Exception(Resources.Connection_Client_Not_LoggedIn);

            // May not login immediately, but from app code will try again later:
            if (s_instance.m_wsgClient == null)
                s_instance.OnLogin();
            // Even when the login check is skipped, an instance with a null main client is never
            // returned; the caller gets the in-progress message and can call again.
            if (s_instance.m_wsgClient == null)
                throw new Exception(Resources.Connection_Client_Not_LoggedIn_InProgress);
            return s_instance;
        }

        private TransmittalLibrary()
        {
            Api.Initialize(Api.InitFlags.eWithLocalProvider);
            m_connection = new Connection();
            // Subscribing before the first OnLogin call means any later login rebuilds both
            // clients.
            m_connection.OnLogin += OnLogin;
            m_connection.OnLogout += OnLogout;

            OnLogin(); // In case already logged in.

        }

        // Only use in unit tests
        protected TransmittalLibrary(string testKey)
        {
            // This constructor skips API setup and leaves m_connection null, so a test subclass
            // must override members that read it, such as CurrentUser and UrlProvider.
            if (testKey != "UNIT_TESTS")
            {
                throw new System.UnauthorizedAccessException();
            }
        }

        void OnLogin()
        {
            var wsgBaseAddress = m_connection.BtsUrl;
            // Returning early leaves any existing clients as they are.
            if (wsgBaseAddress == null)
                return; // probably still logging in

            // Both repositories below are given this one proxy instance.
            var wsgRepository = new BTSTypes.PwdmRoutingProxy(wsgBaseAddress, "BTS--Global", "BtsSchema", 20190516, s_productInfo);

            m_wsgClient = new BTSTypes.Repository(
                wsgBaseAddress,
                null, // schema, default
                null, // connection
                null, //  authenticationCookie, default
                null, // authenticationToken, default
                s_productInfo,
                wsgRepository,
                false
            );

            m_wsgClientMinimalTree = new BTSTypes.Repository(
                wsgBaseAddress,
                null, // schema, default
                null, // connection
                null, //  authenticationCookie, default
                null, // authenticationToken, default
                s_productInfo,
                wsgRepository,
                true
            );
        }

        void OnLogout()
        {
            // Only the main client is cleared; m_wsgClientMinimalTree keeps its last value.
            m_wsgClient = null;

        }

        public virtual string CurrentUser { get { return m_connection.LoggedInUserEmail; } }

        public virtual IUrlProvider UrlProvider { get { return m_connection; } }
        #endregion

        #region Utility Functions

        /// <summary>
        /// The local id becomes a project object on the active datasource; its persistent id is
        /// handed back through projectGuid before the datasource overload is called.
        /// </summary>
        protected virtual string GetExistingBcProjectId(int projectId, out Guid projectGuid)
        {
            var datasource = GetActiveProjectWiseDatasource();
            var projectIdObj = datasource.Projects.MakeFromLocalId(projectId);
            projectGuid = projectIdObj.PersistentId;
            return GetExistingBcProjectId(datasource, projectIdObj);
        }

        protected virtual string GetExistingBcProjectId(int projectId)
        {
            Guid projectGuid;
            // For callers that do not need the project's persistent id, which is thrown away here.
            return GetExistingBcProjectId(projectId, out projectGuid);
        }

        // used when testing
        protected virtual bool IsTestMode()
        {
            // Virtual so that test subclasses can return true.
            return false;
        }
        #endregion
    }
}
