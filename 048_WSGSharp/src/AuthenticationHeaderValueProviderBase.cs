using System;
using System.Linq;
using System.Net.Http.Headers;
using System.Runtime.ExceptionServices;
using System.Threading.Tasks;

namespace WSGSharp
{
    /// <summary>
    ///     Base class for synchronous/asynchronous implementations of the <see cref="IAuthenticationHeaderValueProvider" />
    ///     interface.
    /// </summary>
    public abstract class AuthenticationHeaderValueProviderBase : IAuthenticationHeaderValueProvider
    {
        /// <summary>
        ///     Asynchronously retrieves the authentication header value.
        /// </summary>
        /// <returns>
        ///     A <see cref="Task{TResult}" /> whose result will be the retrieved <see cref="AuthenticationHeaderValue" />.
        /// </returns>
        public abstract Task<AuthenticationHeaderValue> GetAuthenticationHeaderValueAsync();

        /// <summary>
        ///     Gets the authentication header value.
        /// </summary>
        public virtual AuthenticationHeaderValue AuthenticationHeaderValue
        {
            get
            {
                AuthenticationHeaderValue authenticationHeaderValue = null;
                Task<AuthenticationHeaderValue> task = GetAuthenticationHeaderValueAsync();

                try
                {
                    authenticationHeaderValue = task.Result;
                }
                catch (AggregateException ex)
                {
                    ExceptionDispatchInfo.Capture(ex.InnerExceptions.First()).Throw();
                }

                return authenticationHeaderValue;
            }
        }
    }
}
