using System;
using System.Net;

namespace PwdiProjectPresentation.ProjectStorage
{
    /// <summary>
    /// A request to the project's share that did not succeed
    /// </summary>
    public class ProjectShareStorageException : Exception
    {
        public ProjectShareStorageException(HttpStatusCode requestResult)
            : base(requestResult.ToString())
        {
            RequestResult = requestResult;
        }

        public HttpStatusCode RequestResult { get; private set; }
    }

    /// <summary>
    /// The server copy of the project could not be updated
    /// </summary>
    public class FailedToUpdateException : ProjectShareStorageException
    {
        public FailedToUpdateException(HttpStatusCode requestResult) : base(requestResult)
        {
        }
    }

    /// <summary>
    /// The project could not be unlocked
    /// </summary>
    public class FailedToUnlockException : ProjectShareStorageException
    {
        public FailedToUnlockException(HttpStatusCode requestResult) : base(requestResult)
        {
        }
    }
}
