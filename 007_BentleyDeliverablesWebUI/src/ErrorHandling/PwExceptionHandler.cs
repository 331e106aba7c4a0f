/*
 * Runs a delegate and, if it throws, logs the exception and records it in the shared ErrorStore
 * under the caller's handler id before rethrowing it. The caller still sees the exception with its
 * original stack, because each catch uses a bare throw.
 */
using Bentley.Deliverables.Common.Exceptions;
using ProjectWise;
using System;
using Microsoft.Extensions.Logging;

namespace Bentley.Deliverables.WebUI.ErrorHandling
{
    class PwExceptionHandler
    {
        private readonly ErrorStore m_errorStore;
        private readonly ILogger m_logger;

        public PwExceptionHandler(ILogger logger, ErrorStore errorStore)
        {
            m_logger = logger;
            m_errorStore = errorStore;
        }

        /// <summary>
        /// Returns the delegate's result unchanged on success. A null errorHandlerId still logs the
        /// failure and rethrows, but nothing is stored.
        /// </summary>
        public T CatchAndLogPweException<T>(Func<T> a, string functionName, string errorHandlerId)
        {
            try
            {
                return a.Invoke();
            }
            catch (ManagedPwException ex)
            {
                m_logger.LogError("Error occured in " + functionName + " with handleId: " + errorHandlerId + ", " + ex.ToString());
                if (errorHandlerId != null)
                    m_errorStore.AddError(errorHandlerId, ex);
                throw;
            }
            catch (AggregateException exx)
            {
                if (errorHandlerId != null)
                    m_errorStore.AddError(errorHandlerId, exx);
                throw;
            }
            catch (Exception ex)
            {
                m_logger.LogError(ex.ToString());
                if (errorHandlerId != null)
                    m_errorStore.AddError(errorHandlerId, ex);
                throw;
            }
        }
    }
}
