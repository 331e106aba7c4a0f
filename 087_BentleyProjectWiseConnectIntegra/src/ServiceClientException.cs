using System;

namespace Bentley.ProjectWise.ConnectIntegration.RepositoryFederation
{
    /// <summary>
    /// An exception that is thrown when there is a client side exception that occurs in the ServiceClient class.
    ///  For errors in transport see the ServiceErrorException class which may be a subclass of ServiceClientException.
    /// </summary>
    public class ServiceClientException : System.Exception
    {
        /// <summary>
        /// Constructs a new instance of ServiceClientException
        /// </summary>
        /// <param name="message">A message identifying what went wrong</param>
        public ServiceClientException(string message) : base(message)
        {
        }

        /// <summary>
        /// Constructs a new instance of ServiceClientException
        /// </summary>
        public ServiceClientException() : base()
        {
        }
    }
}
