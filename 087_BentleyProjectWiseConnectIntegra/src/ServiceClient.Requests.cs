using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Web.Script.Serialization;
using Bentley.ProjectWise.ConnectIntegration.RepositoryFederation.ServiceContract;

namespace Bentley.ProjectWise.ConnectIntegration.RepositoryFederation
{
    /// <summary>
    /// The requests to the Repository Federation service: reading and creating FederatedRepository instances
    /// </summary>
    public partial class ServiceClient
    {
        /// <summary>
        /// The name under which the service discovery knows the Repository Federation service
        /// </summary>
        private const string ServiceDiscoveryName = "RepositoryFederation.URL";

        /// <summary>
        /// Gets the base URI of the Repository Federation service from the CONNECTION client's service discovery
        /// </summary>
        private Uri ServiceUri
        {
            get
            {
                if (null == m_repositoryFederationServiceUri)
                {
                    string url = ConnectClientApi.GetBuddiUrl(ServiceDiscoveryName);
                    if (String.IsNullOrEmpty(url))
                        throw new ServiceClientException("The Repository Federation service URL could not be discovered");
                    m_repositoryFederationServiceUri = new Uri(url);
                }
                return m_repositoryFederationServiceUri;
            }
        }

        /// <summary>
        /// Gets the repositories of the given connect project that federate the given work area
        /// </summary>
        /// <param name="workAreaGuid">The work area, the instance id of its repository</param>
        /// <param name="connectProjectId">The internal id of the connect project</param>
        /// <returns>The repositories found; none when the service has no such instance</returns>
        private IEnumerable<FederatedRepository> GetRepositories(Guid workAreaGuid, Guid connectProjectId)
        {
            Uri requestUri = GetRepositoryUri(connectProjectId, workAreaGuid.ToString());
            using (HttpResponseMessage response = Send(HttpMethod.Get, requestUri, null))
            {
                if (HttpStatusCode.NotFound == response.StatusCode)
                    return new List<FederatedRepository>();
                EnsureSuccess(requestUri, HttpMethod.Get, response);
                var instances = new JavaScriptSerializer().Deserialize<FederatedRepositoryInstances>(response.Content.ReadAsStringAsync().Result);
                return (null == instances || null == instances.instances) ? new List<FederatedRepository>() : instances.instances;
            }
        }

        /// <summary>
        /// Makes the FederatedRepository instance that federates the given work area
        /// </summary>
        private FederatedRepository MakeRepository(string name, string description, Guid workAreaGuid, Uri wsgWorkAreasUrl, Guid connectProjectId)
        {
            return new FederatedRepository
            {
                instanceId = workAreaGuid.ToString(),
                schemaName = "RepositoryFederation",
                className = "FederatedRepository",
                properties = new FederatedRepository.Properties
                {
                    Type = "ProjectWise",
                    Url = wsgWorkAreasUrl,
                    Name = name,
                    Description = description
                }
            };
        }

        /// <summary>
        /// Creates the given repository in the given connect project
        /// </summary>
        private void PostRepository(Guid connectProjectId, FederatedRepository repository)
        {
            Uri requestUri = GetRepositoryListUri(connectProjectId);
            string body = new JavaScriptSerializer().Serialize(new { instance = repository });
            using (HttpResponseMessage response = Send(HttpMethod.Post, requestUri, body))
            {
                EnsureSuccess(requestUri, HttpMethod.Post, response);
            }
        }

        /// <summary>
        /// Sends a request with the signed-in user's token for the service
        /// </summary>
        private HttpResponseMessage Send(HttpMethod method, Uri requestUri, string jsonBody)
        {
            var request = new HttpRequestMessage(method, requestUri);
            string token = ConnectClientApi.GetSerializedDelegateSecurityToken(ServiceUri.GetLeftPart(UriPartial.Authority));
            request.Headers.TryAddWithoutValidation("Authorization", "Token " + Convert.ToBase64String(Encoding.UTF8.GetBytes(token)));
            if (null != jsonBody)
                request.Content = new StringContent(jsonBody, Encoding.UTF8, "application/json");
            return HttpClient.SendAsync(request).Result;
        }

        /// <summary>
        /// Throws a ServiceErrorException with the service's error body when the response is not a success
        /// </summary>
        private static void EnsureSuccess(Uri requestUri, HttpMethod method, HttpResponseMessage response)
        {
            if (response.IsSuccessStatusCode)
                return;
            ServiceError error = null;
            try
            {
                error = new JavaScriptSerializer().Deserialize<ServiceError>(response.Content.ReadAsStringAsync().Result);
            }
            catch (ArgumentException)
            {
                // the body is no service error
            }
            throw new ServiceErrorException(requestUri, method, response.StatusCode,
                null == error ? null : error.errorId, null == error ? null : error.errorMessage, null == error ? null : error.errorDescription);
        }
    }
}
