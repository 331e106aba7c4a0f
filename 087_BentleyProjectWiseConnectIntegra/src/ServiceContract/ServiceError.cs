namespace Bentley.ProjectWise.ConnectIntegration.RepositoryFederation.ServiceContract
{
    /// <summary>
    /// A service contract for transport error responses
    /// </summary>
    internal class ServiceError
    {
        public string errorDescription { get; set; }
        public string errorId { get; set; }
        public string errorMessage { get; set; }
    }
}
