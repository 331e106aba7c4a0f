using System;
using System.Linq;
using System.Net;
using System.Net.Http;

namespace Bentley.ProjectWise.ConnectIntegration.RepositoryFederation
{
    /// <summary>
    /// Exception thrown when the client receives an error from the service
    /// </summary>
    [Serializable]
    public class ServiceClientException : Exception
    {
        /// <summary>
        /// Constructor for an exception with a message.
        /// </summary>
        /// <param name="message">The exception message.</param>
        public ServiceClientException(String message) : base(message)
        {
        }

        /// <summary>
        /// Constructor for an exception with no message
        /// </summary>
        public ServiceClientException()
            : base()
        { 
        }
    }

    /// <summary>
    /// Exception version of an error within the service
    /// </summary>
    [Serializable]
    public class ServiceErrorException : ServiceClientException
    {
        /// <summary>
        /// Constructor for the class.
        /// </summary>
        /// <param name="requestUri">URI used in the request that failed.</param>
        /// <param name="requestMethod">HTTP method used in the request that failed.</param>
        /// <param name="responseStatusCode">HTTP status code returned in the response.</param>
        /// <param name="serviceErrorId">Id from the body of the ServiceError returned.</param>
        /// <param name="serviceErrorMessage">Message in the body of the ServiceError returned.</param>
        /// <param name="serviceErrorDescription">Description in the body of the ServiceError returned.</param>
        public ServiceErrorException(Uri requestUri, HttpMethod requestMethod, HttpStatusCode responseStatusCode, String serviceErrorId, String serviceErrorMessage, String serviceErrorDescription)
        {
            m_requestUri = requestUri;
            m_requestMethod = requestMethod;
            m_responseStatusCode = responseStatusCode;
            m_serviceErrorId = serviceErrorId;
            m_serviceErrorMessage = serviceErrorMessage;
            m_serviceErrorDescription = serviceErrorDescription;
        }

        /// <summary>
        /// Message to return
        /// </summary>
        public override String Message
        {
            get
            {
                return String.Format(@"Repository Federation Service error occurred." +
                                        "\n" +
                                        @"Request URI: {0}" + "\n" +
                                        @"Request method: {1}" + "\n" +
                                        @"Response status: {2}" + "\n" +
                                        @"Service error id: {3}" + "\n" +
                                        @"Service error message: {4}" + "\n" +
                                        @"Service error description: {5}",
                                        m_requestUri,
                                        m_requestMethod,
                                        m_responseStatusCode,
                                        (null != m_serviceErrorId) ? m_serviceErrorId : String.Empty,
                                        (null != m_serviceErrorMessage) ? m_serviceErrorMessage : String.Empty,
                                        (null != m_serviceErrorDescription) ? m_serviceErrorDescription : String.Empty);
            }
        }

        /// <summary> URI used in the request that failed </summary>
        public Uri RequestUri
        {
            get
            {
                return m_requestUri;
            }
        }

        /// <summary> HTTP method used in the request that failed </summary>
        public HttpMethod RequestMethod
        {
            get
            {
                return m_requestMethod;
            }
        }

        /// <summary> HTTP status code returned in the response </summary>
        public HttpStatusCode ResponseStatusCode
        {
            get
            {
                return m_responseStatusCode;
            }
        }

        /// <summary> Id from the body of the ServiceError returned </summary>
        public String ServiceErrorId
        {
            get
            {
                return m_serviceErrorId;
            }
        }

        /// <summary> Message in the body of the ServiceError returned </summary>
        public String ServiceErrorMessage
        {
            get
            {
                return m_serviceErrorMessage;
            }
        }

        /// <summary> Description in the body of the ServiceError returned </summary>
        public String ServiceErrorDescription
        {
            get
            {
                return m_serviceErrorDescription;
            }
        }

        [NonSerialized] private Uri m_requestUri;
        [NonSerialized] private HttpMethod m_requestMethod;
        [NonSerialized] private HttpStatusCode m_responseStatusCode;
        [NonSerialized] private String m_serviceErrorId;
        [NonSerialized] private String m_serviceErrorMessage;
        [NonSerialized] private String m_serviceErrorDescription;
    }    
}
