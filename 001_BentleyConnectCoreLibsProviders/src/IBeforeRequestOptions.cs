using Bentley.ConnectCoreLibs.Common.Authorization;
using System;
using System.Net.Http;
using System.Threading.Tasks;

namespace Bentley.ConnectCoreLibs.Providers
{
    /// <summary>
    /// The Interface to represent a set of methods that allows for the validation of a request.
    /// </summary>
    public interface IBeforeRequestOptions
    {

        /// <summary>
        /// A method that is actually used to validate a request.
        /// </summary>
        Func<IServiceProvider, HttpRequestMessage, AuthorizationContext, Task> DoAuthorizeRequest { get; set; }
    }
}
