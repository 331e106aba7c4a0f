using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using Bentley.ProjectWise.ConnectIntegration.RepositoryFederation.ServiceContract;
using Bentley.Connect.Client.API.V1;
using Bentley.Connect.Client.Service.Interface;

namespace Bentley.ProjectWise.ConnectIntegration.RepositoryFederation.ServiceContract
{
    public class FederatedRepository
    {
        /// <summary> The instance Id can be set in the form used for the URI. In this case it is the ProjectID </summary>
        private string m_instanceId;
        public string instanceId { get { return m_instanceId; } set { m_instanceId = value; } }

        /// <summary> The schema for a BIS Federated Repository </summary>
        private string m_schemaName;
        public string schemaName { get { return m_schemaName; } set { m_schemaName = value; } }

        /// <summary> The class name for a BIS Federated Repository </summary>
        private string m_className;
        public string className { get { return m_className; } set { m_className = value; } }

        /// <summary> The properties for a BIS Federated Repository </summary>
        private Properties m_properties;
        public Properties properties { get { return m_properties; } set { m_properties = value; } }

        /// <summary> Metadata field used for concurrency control </summary>
        private string m_eTag;
        public string eTag { get { return m_eTag; } set { m_eTag = value; } }

        /// <summary> The properties for a BIS Federated Repository </summary>
        public class Properties
        {
            /// <summary> Type of repository just "ProjectWise" for now </summary>
            private string m_type;
            public string Type { get { return m_type; } set { m_type = value; } }

            /// <summary> ProjectWise Service URL: http://localhost/ws or net.pipe://localhost/ws  </summary>
            private Uri m_url;
            public Uri Url { get { return m_url; } set { m_url = value; } }

            /// <summary> ProjectWise Administration URL http://localhost/Aws or net.pipe://localhost/Aws </summary>
            private Uri m_uiUrl;
            public Uri UIUrl { get { return m_uiUrl; } set { m_uiUrl = value; } }

            /// <summary> Repository name in ProjectWise </summary>
            private string m_name;
            public string Name { get { return m_name; } set { m_name = value; } }

            /// <summary>  Descriptive text in ProjectWise </summary>
            private string m_description;
            public string Description { get { return m_description; } set { m_description = value; } }
        }
    }

    /// <summary> Enumerable collection of BIS FederatedRepositories instances </summary>
    class FederatedRepositoryInstances
    {
        /// <summary> Actual collection </summary>
        private List<FederatedRepository> m_instances;
        public List<FederatedRepository> instances { get { return m_instances; } set { m_instances = value; } }
    }

    class ServiceError
    {
        private string m_errorDescription;
        public string errorDescription { get { return m_errorDescription; } set { m_errorDescription = value; } }
        private string m_errorId;
        public string errorId { get { return m_errorId; } set { m_errorId = value; } }
        private string m_errorMessage;
        public string errorMessage { get { return m_errorMessage; } set { m_errorMessage = value; } }
    }
}
