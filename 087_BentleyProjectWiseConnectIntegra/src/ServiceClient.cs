using System;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Runtime.InteropServices;
using System.Web.Script.Serialization;
using Bentley.ProjectWise.ConnectIntegration.RepositoryFederation.ServiceContract;
using Bentley.Connect.Client.API.V1;

namespace Bentley.ProjectWise.ConnectIntegration.RepositoryFederation
{
    /// <summary>
    /// A class containing utility functions to Ensure repositories in the RepositoryFederation Service and to GetRepositories from it
    /// </summary>
    /// <remarks>  
    /// The JSON request and response contracts are read and written by this class
    /// </remarks>
    public partial class ServiceClient : IDisposable
    {
        private Bentley.Connect.Client.API.V1.ConnectClientAPI m_connectClientApi;
        private HttpClient m_httpClient;
        private Uri m_repositoryFederationServiceUri;

        /// <summary>
        /// Checks to see if the given project ( associated with the given work area ) already has a repository
        /// </summary>
        /// <param name="workAreaGuid">The work area associated with the project to check for existence of a federation repository</param>
        /// <param name="connectProjectId">The internal id of the project to check for existence of a federation repository</param>
        /// <returns>Is there at least one repository for the given connect project</returns>
        [return: MarshalAs(UnmanagedType.U1)]
        public bool RepositoryExists(Guid workAreaGuid, Guid connectProjectId)
        {
            return GetRepositories( workAreaGuid, connectProjectId).Any();
        }

        /// <summary>
        /// This method will make sure that the given project (associated with the given work area) has a repository associated with it
        /// </summary>
        /// <param name="name">A unique name for the repository</param>
        /// <param name="description">A description for the repository</param>
        /// <param name="workAreaGuid">The work area associated with the project to create a federation repository for</param>
        /// <param name="wsgWorkAreasUrl">The Url to the ConnectWSG service for the given work area</param>
        /// <param name="connectProjectId">The internal id of the project to create a federation repository for</param>
        public void EnsureRepository(string name,string description, Guid workAreaGuid, Uri wsgWorkAreasUrl, Guid connectProjectId )
        {
            if ( !  GetRepositories( workAreaGuid, connectProjectId).Any() )
            {
                var repository = MakeRepository(name,description,workAreaGuid, wsgWorkAreasUrl, connectProjectId);
                PostRepository(connectProjectId, repository);
            }
        }

        #region Dispose and finalize implementation
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose( bool disposing )
        {
            if ( disposing )
            {
                DisposeApiClient();
            }
        }

        private void DisposeApiClient()
        {
            var apiClient = m_connectClientApi;
            if (null != apiClient)
                apiClient.Dispose();
        }
        #endregion

        #region internal properties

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

        private HttpClient HttpClient
        {
            get
            {
                if ( null == m_httpClient )
                {
                    m_httpClient = new HttpClient();
                    m_httpClient.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
                }
                return m_httpClient;
            }
        }

        #endregion

        #region utility methods

        /// <summary>
        /// Gets the resource URI of the FederatedRepository class for the given connect projectId 
        /// </summary>
        /// <param name="connectProjectId">The internal id of the project whose repositories will be accessed through this URI</param>
        /// <returns>The resource URI of the FederatedRepositories for the given connect project</returns>
        private Uri GetRepositoryListUri(Guid connectProjectId)
        {
            UriBuilder repositoryUriBuilder = new UriBuilder(ServiceUri);
            repositoryUriBuilder.Path += String.Format("/v2.5/Repositories/BentleyCONNECT.RepositoryFederation--{0}/RepositoryFederation/FederatedRepository",
                                        connectProjectId);
            return repositoryUriBuilder.Uri;
        }

        /// <summary>
        /// Gets the URI to a specific repository based on its internal id and the connect projectId that it is associated with
        /// </summary>
        /// <param name="connectProjectId">The internal project id of the repository</param>
        /// <param name="repositoryId">The repository id</param>
        /// <returns>The resource URI of the given repository in the given connect project</returns>
        private Uri GetRepositoryUri(Guid connectProjectId, string repositoryId)
        {
            if (String.IsNullOrEmpty(repositoryId))
            {
                throw new ArgumentException("Parameter is null or empty string", "repositoryId");
            }
            UriBuilder repositoryUriBuilder = new UriBuilder(GetRepositoryListUri(connectProjectId));
            repositoryUriBuilder.Path += "/" + repositoryId;
            return repositoryUriBuilder.Uri;        
        }

        #endregion
    }
}
