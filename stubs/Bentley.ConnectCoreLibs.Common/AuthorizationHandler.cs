// Stand-in for Bentley.ConnectCoreLibs.Common.Authorization.AuthorizationHandler and AuthorizationContext of the
// maker's Bentley.ConnectCoreLibs.Common library (not served): the handler authorizes an outgoing request (sets its
// credentials) through the function that the application hands it, in the form of IBeforeRequestOptions.DoAuthorizeRequest.
using System;
using System.Net.Http;
using System.Threading.Tasks;

namespace Bentley.ConnectCoreLibs.Common.Authorization
{
    public class AuthorizationContext
    {
    }

    public class AuthorizationHandler
    {
        private readonly Func<IServiceProvider, HttpRequestMessage, AuthorizationContext, Task> m_doAuthorizeRequest;

        public AuthorizationHandler(Func<IServiceProvider, HttpRequestMessage, AuthorizationContext, Task> doAuthorizeRequest)
        {
            m_doAuthorizeRequest = doAuthorizeRequest;
        }

        public Task DoAuthorizeRequest(IServiceProvider serviceProvider, HttpRequestMessage request)
        {
            return m_doAuthorizeRequest(serviceProvider, request, new AuthorizationContext());
        }
    }
}
