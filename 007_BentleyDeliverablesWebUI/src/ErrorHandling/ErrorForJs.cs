/*
 * Turns exceptions into a flat record of id, type, message and details for JSON serialization to
 * the page. CreateFromEx unwraps aggregate exceptions and picks a constructor by the runtime
 * exception type. Each constructor fills all four properties in its own way.
 */
using Bentley.Deliverables.Common.Exceptions;
using ProjectWise;
using System;

namespace Bentley.Deliverables.WebUI.ErrorHandling
{
    /// <summary>
    /// This is being sent to switched to serialize to javascript, that might serialize Id to camelCase
    /// </summary>
    public class ErrorForJs
    {
        /// <summary>
        /// Order matters here: AggregateException is tested first so its wrapped exception is
        /// reported instead of the wrapper. The two ProjectWise types are tested before the generic
        /// fallback.
        /// </summary>
        public static ErrorForJs CreateFromEx(Exception ex)
        {
            switch (ex)
            {
                case AggregateException exx:
                {
                    // InnerException is the first inner exception, so only that one is reported;
                    // others are dropped. The recursion also unwraps nested aggregates.
                    if (exx.InnerException != null)
                        return CreateFromEx(exx.InnerException);
                    return new ErrorForJs(exx);
                }
                case PwException exxx:
                    return new ErrorForJs(exxx);
                case ManagedPwException exxxx:
                    return new ErrorForJs(exxxx);
                default:
                    return new ErrorForJs(ex);
            }
        }

        public ErrorForJs(ManagedPwException ex)
        {
            ErrorId = ex.Id;
            Message = ex.Title;
            Details = ex.Details;
            // Only ExceptionType.ProjectWise keeps its category; every other value becomes
            // ErrorType.Unknown.
            switch (ex.ExeptionType)
            {
                case ExceptionType.ProjectWise:
                    ErrorType = ErrorType.ProjectWise;
                    break;
                default:
                    ErrorType = ErrorType.Unknown;
                    break;
            }
        }

        public ErrorForJs(PwException ex)
        {
            ErrorId = (int)ex.ErrorId;
            Message = ex.Message;
            // The stack trace serves as Details, and is null if the exception was never thrown.
            Details = ex.StackTrace;
            ErrorType = ErrorType.ProjectWise;
        }

        public ErrorForJs(Exception ex)
        {
            // Zero marks an error that has no ProjectWise error id.
            ErrorId = 0;
            Message = ex.Message;
            Details = ex.StackTrace;
            ErrorType = ErrorType.Unknown;
        }

        public ErrorForJs(ErrorType err, PwdmErrorId id, string message, string details)
        {
            ErrorId = (int) id;
            Message = message;
            Details = details;
            ErrorType = err;
        }

        public int ErrorId { get; set; }

        public ErrorType ErrorType { get; set; }

        public string Message { get; set; }

        public string Details { get; set; }
    }
}
