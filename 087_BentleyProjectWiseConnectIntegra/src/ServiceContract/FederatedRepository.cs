/*
 * Holds one federated repository instance as JSON data, with the repository's own fields nested in
 * Properties; property names stay as written because serialized JSON keys are taken from them.
 */
using System;

namespace Bentley.ProjectWise.ConnectIntegration.RepositoryFederation.ServiceContract
{
    //Matches RepositoryFederation RepositoryFederation.FederatedRepository--1.0.0 schema
    public class FederatedRepository
    {
        public string instanceId { get; set; }

        public string schemaName { get; set; }

        public string className { get; set; }

        public Properties properties { get; set; }

        public string eTag { get; set; }

        /// <summary>
        /// Repository details sent and received under the instance's "properties" key.
        /// </summary>
        public class Properties
        {
            public string Type { get; set; }

            public Uri Url { get; set; }

            public Uri UIUrl { get; set; }

            public string Name { get; set; }

            public string Description { get; set; }
        }
    }
}
