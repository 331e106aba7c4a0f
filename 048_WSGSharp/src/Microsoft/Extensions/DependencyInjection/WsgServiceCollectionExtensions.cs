using System;
using Newtonsoft.Json.Linq;
using WSGSharp.Authentication;
using SupplyChain.Authentication;
using SupplyChain.Authentication.Options;
using SupplyChain.Authentication.TokenProviders;
using SupplyChain.Authentication.ScopeProviders;
using SupplyChain.Authentication.SchemeProviders;
using Microsoft.Extensions.Http;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.DependencyInjection.Extensions;
using System.Net.Http;

namespace Microsoft.Extensions.DependencyInjection
{
    public static class WsgServiceCollectionExtensions
    {
        /// <summary>
        /// A utility method that adds the custom WSG SAML token provider and the SAML scope provider to the service collection.
        /// </summary>
        /// <param name="services">The services container in which the token provider is registered.</param>
        /// <returns>The supplied service collection.</returns>
        public static IServiceCollection AddSamlCurrentUserTokenProvider(
            this IServiceCollection services)
        {
            services.TryAddTransient<SamlCurrentUserTokenProvider>();
            services.TryAddTransient<SamlScopeProvider>();
            return services;
        }

        /// <summary>
        /// A utlity method that adds an SupplyChain HTTP authentication message handler to the named HTTP client definition.
        /// Specifically, this implementation adds a handler that makes use of the custom SAML token provider.
        /// </summary>
        /// <param name="builder">The HTTP client builder which accumulates pipeline elements.</param>
        /// <returns>The supplied builder.</returns>
        public static IHttpClientBuilder AddSamlCurrentUserAuthenticationHandler(this IHttpClientBuilder builder)
        {
            return builder.AddHttpMessageHandler(sp => new AuthenticationHandler(tokenProvider: sp.GetRequiredService<SamlCurrentUserTokenProvider>(),
                                                                                 scopeProvider: sp.GetRequiredService<SamlScopeProvider>(), 
                                                                                 schemeProvider: new TokenSchemeProvider()));
        }

        /// <summary>
        /// A utility method kept for debugging scenarios; it adds no handler and returns the builder unchanged.
        /// </summary>
        /// <param name="builder">The HTTP client builder which accumulates pipeline elements.</param>
        /// <returns>The supplied builder.</returns>
        public static IHttpClientBuilder AddDebugRequestMessageHandler(this IHttpClientBuilder builder)
        {
            return builder;
        }

        public static IServiceCollection AddOidcTokenDelegationProvider(this IServiceCollection services, Action<OidcObjectOptions> configureAssertionClientOptions)
        {
            return services.AddOidcTokenDelegationProvider<OidcUserTokenProvider, TokenDelegationCacheKeyProvider>(configureAssertionClientOptions);
        }
    }

}
