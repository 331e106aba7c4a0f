using System;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using Bentley.ProjectWise.ConnectIntegration.RepositoryFederation.ServiceContract;
using Bentley.Connect.Client.API.V1;
using Bentley.Connect.Client.Service.Interface;

namespace Bentley.ProjectWise.ConnectIntegration.RepositoryFederation
{
    /// <summary>
    /// Service interface class allowing an application to access the service 
    /// indirectly without being concerned with its implementation.
    /// </summary>
    public partial class ServiceClient : IDisposable
    {
        private ConnectClientAPI m_connectClientApi;
        private HttpClient m_httpClient;
        private Uri m_repositoryFederationServiceUri;

        /// <summary> Check the service to make sure the repository has been federated for the project/work area </summary>
        /// <param name="workAreaGuid"></param>
        /// <param name="connectProjectId"></param>
        /// <returns></returns>
        public Boolean RepositoryExists(Guid workAreaGuid, Guid connectProjectId)
        {
            // Get repositories from the service associated with the given work area.
            var repositories = GetRepositories(workAreaGuid, connectProjectId);

            // See if any exist.
            return repositories.Any();
        }

        /// <summary> If repository is not already federated, add it. </summary>
        public void EnsureRepository(string name, string description, Guid workAreaGuid, Uri wsgWorkAreasUrl, Guid connectProjectId)
        {
            // Get repositories from the service associated with the given work area.
            var repositories = GetRepositories(workAreaGuid, connectProjectId);

            // If repository doesn't exist.
            if (!repositories.Any())
            {
                // Make a repository instance using the repository id and the given work area Guid.
                var repository = MakeRepository(name, description, workAreaGuid, wsgWorkAreasUrl, connectProjectId);

                // Create the respository.
                PostRepository(connectProjectId, repository);
            }
        }

        // Dispose
        #region public Dispose(), Dispose(Boolean disposing), InternalDispose()

        /// <summary>
        /// Dispose this class, clean up unmanaged objects.
        /// </summary>
        protected virtual void Dispose(Boolean disposing)
        {
            if (disposing)
            {
                InternalDispose();
            }
        }

        /// <summary> 
        /// Performs application-defined tasks associated with freeing, releasing, or 
        /// resetting unmanaged resources. 
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            // Tell the garbage collector not to call the finalize method because we've already
            // disposed of this object.
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Dispose of the instance.
        /// </summary>
        private void InternalDispose()
        {
            if (null != m_connectClientApi)
            {
                ((IDisposable)m_connectClientApi).Dispose();
            }
            if (null != m_httpClient)
            {
                m_httpClient.Dispose();
            }
        }

        #endregion // public Dispose(), Dispose(Boolean disposing), InternalDispose()

        /// <summary>API retrieving ConnectClientService URLs.</summary>
        private ConnectClientAPI ConnectClientApi
        {
            get
            {
                if (null == m_connectClientApi)
                {
                    m_connectClientApi = new ConnectClientAPI();
                }
                return m_connectClientApi;
            }
        }

        /// <summary> HTTP client object for accessing the service </summary>
        private HttpClient HttpClient
        {
            get
            {
                if (null == m_httpClient)
                {
                    // Create a HTTP client object for accessing the Repository Federation service.
                    m_httpClient = new HttpClient();
                    // Indicate that the content type of the request should be 'application/json'.
                    m_httpClient.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
                }
                return m_httpClient;
            }
        }

        /// <summary> Build a URI addressing the federated repositories for a project in the RepositoryFederation service. </summary>
        /// <param name="connectProjectId"></param>
        /// <returns></returns>
        private Uri GetRepositoryListUri(Guid connectProjectId)
        {
            UriBuilder uriBuilder = new UriBuilder(ServiceUri);
            uriBuilder.Path += string.Format(@"v2.5/Repositories/BentleyCONNECT.RepositoryFederation--{0}/RepositoryFederation/FederatedRepository", connectProjectId);
            return uriBuilder.Uri;
        }

        /// <summary> Build a URI addressing a specific federated repository in a project in the RepositoryFederation service. </summary>
        /// <param name="connectProjectId"></param>
        /// <param name="repositoryId"></param>
        /// <returns></returns>
        private Uri GetRepositoryUri(Guid connectProjectId, string repositoryId)
        {
            UriBuilder uriBuilder;
            if (String.IsNullOrEmpty(repositoryId))
            {
                throw new ArgumentException(@"Parameter is null or empty string", @"repositoryId");
            }
            uriBuilder = new UriBuilder(GetRepositoryListUri(connectProjectId));
            uriBuilder.Path += @"/" + repositoryId;
            return uriBuilder.Uri;
        }
    }
}
