using System;

namespace Bentley.REST.Yarc.Helpers
{
    public class WsgRepositoryContext
    {
        /// <summary>
        /// Target service, defaults to v2.4
        /// </summary>
        public string ServiceVersion { get; set; } = "v2.4";

        /// <summary>
        /// Target index, defaults to BentleyCONNECT--default
        /// </summary>
        public string RepositoryIdentifier { get; set; } = "BentleyCONNECT--default";

        /// <summary>
        /// Target server url. NOTE: Does not include targeting information (http://server/v/r/R/id)
        /// </summary>
        public Uri RepositoryUri { get; set; }

        public YarcEvents Events { get; set; } = new YarcEvents();

        public WsgRepositoryContext(Uri repositoryUri)
        {
            RepositoryUri = repositoryUri;
        }

        public WsgRepositoryContext(Uri repositoryUri, string serviceVersion, string repositoryIdentifier)
        {
            RepositoryUri = repositoryUri;
            ServiceVersion = serviceVersion;
            RepositoryIdentifier = repositoryIdentifier;
        }
    }
}
