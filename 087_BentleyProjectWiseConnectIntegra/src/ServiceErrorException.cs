using System;
using System.Net;
using System.Net.Http;

namespace Bentley.ProjectWise.ConnectIntegration.RepositoryFederation
{
    /// <summary>
    /// An exception class used when transport layer errors occur.
    /// </summary>
    public class ServiceErrorException : ServiceClientException
    {
        private Uri m_requestUri;
        private HttpMethod m_requestMethod;
        private HttpStatusCode m_responseStatusCode;
        private string m_serviceErrorId;
        private string m_serviceErrorMessage;
        private string m_serviceErrorDescription;
        /// <summary>
        /// Constructs an instance of ServiceErrorException
        /// </summary>
        /// <param name="requestUri">The uri being requested from the service when the error occurred</param>
        /// <param name="requestMethod">The CRUD operation being run when the error occurred</param>
        /// <param name="responseStatusCode">The response status code when the error occurred</param>
        /// <param name="serviceErrorId">The special service error id when the error occurred or null if there wasn't one</param>
        /// <param name="serviceErrorMessage">The special service error message when the error occurred or null if there wasn't one</param>
        /// <param name="serviceErrorDescription">The special service error description when the error occurred or null if there wasn't one</param>
        public ServiceErrorException(Uri requestUri, HttpMethod requestMethod, HttpStatusCode responseStatusCode, string serviceErrorId, string serviceErrorMessage, string serviceErrorDescription)
        {
            m_requestUri = requestUri;
            m_requestMethod = requestMethod;
            m_responseStatusCode = responseStatusCode;
            m_serviceErrorId = serviceErrorId;
            m_serviceErrorMessage = serviceErrorMessage;
            m_serviceErrorDescription = serviceErrorDescription;
        }
        /// <summary>
        /// Gets an error message containing the pertinent information about the transport error
        /// </summary>
        public override string Message
        {
            get
            {
                return String.Format("Repository Federation Service error occurred.\n"
                            + "Request URI: {0}\n"
                            + "Request method: {1}\n"
                            + "Response status: {2}\n"
                            + "Service error id: {3}\n"
                            + "Service error message: {4}\n"
                            + "Service error description: {5}",
                            m_requestUri,
                            m_requestMethod,
                            m_responseStatusCode,
                            null == m_serviceErrorId ? string.Empty : m_serviceErrorId,
                            null == m_serviceErrorMessage ? string.Empty : m_serviceErrorMessage,
                            null == m_serviceErrorDescription ? string.Empty : m_serviceErrorDescription);
            }
        }

        /// <summary>
        /// Gets the request URI leading to this transport error
        /// </summary>
        public Uri RequestUri
        {
            get { return m_requestUri; }
        }

        /// <summary>
        /// Gets the request method leading to this transport error
        /// </summary>
        public HttpMethod RequestMethod
        {
            get { return m_requestMethod; }
        }

        /// <summary>
        /// Gets the response status code for this transport error
        /// </summary>
        public HttpStatusCode ResponseStatusCode
        {
            get { return m_responseStatusCode; }
        }

        /// <summary>
        /// Gets the service error id block from this transport error
        /// </summary>
        public string ServiceErrorId
        {
            get { return m_serviceErrorId; }
        }

        /// <summary>
        /// Gets the service error message from this transport error
        /// </summary>
        public string ServiceErrorMessage
        {
            get { return m_serviceErrorMessage; }
        }

        /// <summary>
        /// Gets the service error description from this transport error
        /// </summary>
        public string ServiceErrorDescription
        {
            get { return m_serviceErrorDescription; }
        }
    }
}
