using Bentley.ConnectCoreLibs.Common.Authorization;
using Bentley.ConnectCoreLibs.Middleware.Abstractions;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.DependencyInjection;

using System;
using System.Net.Http;
using System.Threading.Tasks;

namespace Bentley.ConnectCoreLibs.Providers
{
    /// <summary>
    /// THis class allows for logic to be injected into an BaseProvider as to the what happens before a request is sent to a provider.
    /// </summary>
    public class BeforeRequestEvent
    {
        //for in console cases

        /// <summary>
        /// To use this for the IRavenProvider the root service provider is required. This simplifies the approach if we are using a console application which we
        /// would not have a HttpClient.
        /// </summary>
        /// <param name="rootServiceProvider">The root service provider of the application.</param>
        /// <param name="authHandler">The handler which is validates the request.</param>
        /// <returns>The method which is to be ran before the request is belayed to use the correct authhandler.</returns>
        public static Func<HttpRequestMessage, Task> Event(IServiceProvider rootServiceProvider, AuthorizationHandler authHandler)
        {
            return request =>
            {
                var serviceProvider = rootServiceProvider.GetService<IHttpContextAccessor>()?.HttpContext?.RequestServices ?? rootServiceProvider;

                return DoBeforeRequest(request, serviceProvider, authHandler);
            };
        }

        /// <summary>
        /// This is primarily to be used such that we can use an IHttpAccessor. This also allows for the removal of the correlation id header middleware plugin.
        /// </summary>
        /// <param name="httpAccessor">This is what allows for us to access the http context in the validation step of the RavenProvider.</param>
        /// <param name="authHandler">The handler which is validates the request.</param>
        /// <returns>The method which is to be ran before the request is belayed to use the correct authhandler.</returns>
        public static Func<HttpRequestMessage, Task> Event(IHttpContextAccessor httpAccessor, AuthorizationHandler authHandler)
        {
            return request =>
            {
                return DoBeforeRequest(request, httpAccessor?.HttpContext?.RequestServices, authHandler);
            };
        }

        private static Task DoBeforeRequest(HttpRequestMessage request, IServiceProvider serviceProvider, AuthorizationHandler authHandler)
        {
            var correlationIdAccessor = serviceProvider?.GetService<ICorrelationIdAccessor>();
            if (correlationIdAccessor != null)
            {
                request.Headers.Add("x-correlation-id", correlationIdAccessor.GetCorrelationId());
            }

            return authHandler.DoAuthorizeRequest(serviceProvider, request);
        }
    }
}
