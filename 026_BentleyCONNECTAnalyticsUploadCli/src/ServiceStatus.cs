namespace Bentley.CONNECT.Analytics.UploadClient
{
    /// <summary>
    /// Status of a project at the cloud service. A project that the service does not serve has none (null).
    /// </summary>
    public class ServiceStatus
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public ServiceStatus(string spaceId)
        {
            SpaceId = spaceId;
        }

        /// <summary>
        /// The space of the service that holds the project's data.
        /// </summary>
        public string SpaceId { get; private set; }
    }
}
