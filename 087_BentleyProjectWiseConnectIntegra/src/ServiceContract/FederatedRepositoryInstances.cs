using System.Collections.Generic;

namespace Bentley.ProjectWise.ConnectIntegration.RepositoryFederation.ServiceContract
{
    /// <summary>
    /// Matches the JSON instances response from the Repository Federation Service
    /// </summary>
    internal class FederatedRepositoryInstances
    {
        public List<FederatedRepository> instances { get; set; }
    }
}
