using Bentley.Deliverables.Common.Exceptions;

namespace Bentley.Deliverables.Storage
{
    /// <summary>
    /// Implements the IExceptionHandler.
    /// Refer to the Common documentation/docs for the actual method descriptions.
    /// </summary>
    public partial class ExceptionHandlerImpl : IExceptionHandler
    {
    }
}
