using IdentityModel.Client;
using Microsoft.Extensions.DependencyInjection.Extensions;
using Microsoft.Extensions.Http;
using Microsoft.Extensions.Options;
using Microsoft.IdentityModel.Tokens;
using Microsoft.IdentityModel.Tokens.Saml;
using SupplyChain.Authentication;
using SupplyChain.Authentication.CachingTokenProviders;
using SupplyChain.Authentication.Internal;
using SupplyChain.Authentication.Oidc;
using SupplyChain.Authentication.Options;
using SupplyChain.Authentication.ScopeProviders;
using SupplyChain.Authentication.SchemeProviders;
using SupplyChain.Authentication.TokenCacheKeyProviders;
using SupplyChain.Authentication.TokenProviders;
using SupplyChain.Extensions.Caching;
using SupplyChain.Extensions.Caching.Accessibility;
using SupplyChain.Extensions.Caching.Interfaces;
using System;
using System.Net.Http;

namespace Microsoft.Extensions.DependencyInjection
{
    public static class ServiceCollectionServiceExtensions
    {
        /// <summary>
        /// Add token provider for service identity credentials against the IMS service. Requires cache in services.
        /// </summary>
        /// <param name="services"></param>
        /// <param name="tokenProviderOptions"></param>
        /// <param name="cachingTokenProviderOptions"></param>
        /// <param name="retrieveImsUri"></param>
        public static IServiceCollection AddImsServiceIdentityTokenProvider(this IServiceCollection services,
            Action<ImsTokenProviderOptions> tokenProviderOptions,
            Action<CachingTokenProviderOptions> cachingTokenProviderOptions,
            Func<IServiceProvider, Uri> retrieveImsUri)
        {
            services.Configure(tokenProviderOptions);
            services.AddHttpClient<ServiceIdentityImsTokenProvider>()
                .ConfigureHttpClient((sp, client) => client.BaseAddress = retrieveImsUri(sp));
            services.TryAddTransient(typeof(IServiceOptions<,>), typeof(ServiceOptions<,>));
            services.ConfigureService<CachingImsTokenProvider<ServiceIdentityImsTokenProvider>, CachingTokenProviderOptions>(cachingTokenProviderOptions);
            services.TryAddTransient<SecurityTokenHandler, SamlSecurityTokenHandler>();
            services.TryAddTransient<IDateTimeProvider, DateTimeProvider>();
            services.TryAddTransient<ImsTokenCacheKeyProvider>();
            services.TryAddTransient(sp =>
                ActivatorUtilities.CreateInstance<CachingImsTokenProvider<ServiceIdentityImsTokenProvider>>(sp,
                    sp.GetRequiredService<ServiceIdentityImsTokenProvider>(),
                    sp.GetRequiredService<ImsTokenCacheKeyProvider>()));

            return services;
        }

        /// <summary>
            /// Add token provider for client credentials oidc tokens. Requires cache in services
            /// </summary>
            /// <param name="services"></param>
            /// <param name="configureClientCredentialsOptions"></param>
            /// <param name="cachingTokenProviderOptions"></param>
            /// <param name="retrieveOidcAuthority">the oidc authority from which to request the tokens</param>
            public static IServiceCollection AddOidcClientCredentialsTokenProvider(this IServiceCollection services,
            Action<OidcObjectOptions> configureClientCredentialsOptions,
            Action<CachingTokenProviderOptions> cachingTokenProviderOptions,
            Func<IServiceProvider, string> retrieveOidcAuthority)
            {
                services.TryAddSingleton<IDiscoveryCache>(sp => new DiscoveryCache(retrieveOidcAuthority(sp)));
                services.Configure("ClientCredentialsTokenProvider", configureClientCredentialsOptions);
                services.Configure("CachingOidcClientCredentialsTokenProvider", cachingTokenProviderOptions);
                services.TryAddTransient<IDateTimeProvider, DateTimeProvider>();
                services.AddHttpClient<ClientCredentialsTokenProvider>();
                services.TryAddTransient<ClientCredentialsCacheKeyProvider>();
                services.TryAddTransient(sp =>
                    ActivatorUtilities.CreateInstance<CachingOidcClientCredentialsTokenProvider>(sp,
                        sp.GetRequiredService<ClientCredentialsTokenProvider>(),
                        sp.GetRequiredService<ClientCredentialsCacheKeyProvider>()));

                return services;
            }

        /// <summary>
        /// Add token provider for client credentials oidc tokens. Requires cache in services
        /// </summary>
        /// <param name="services"></param>
        /// <param name="configureClientCredentialsOptions"></param>
        /// <param name="cachingTokenProviderOptions"></param>
        /// <param name="oidcAuthority">the oidc authority from which to request the tokens</param>
        public static IServiceCollection AddOidcClientCredentialsTokenProvider(this IServiceCollection services,
            Action<OidcObjectOptions> configureClientCredentialsOptions,
            Action<CachingTokenProviderOptions> cachingTokenProviderOptions,
            string oidcAuthority)
        {
            return services.AddOidcClientCredentialsTokenProvider(configureClientCredentialsOptions,
                                                                  cachingTokenProviderOptions,
                                                                  _ => oidcAuthority);
        }

        /// <summary>
        /// Adds the <see cref="AuthenticationHandler"/> to the <see cref="IHttpClientBuilder"/>.
        /// </summary>
        /// <param name="builder"></param>
        public static IHttpClientBuilder AddSamlServiceIdentityAuthenticationHandler(this IHttpClientBuilder builder)
        {
            builder.Services.TryAddTransient<SamlScopeProvider>();
            builder.Services.TryAddTransient<TokenSchemeProvider>();
            return builder.AddHttpMessageHandler(
                sp => new AuthenticationHandler(sp.GetRequiredService<CachingImsTokenProvider<ServiceIdentityImsTokenProvider>>(),
                                                sp.GetRequiredService<SamlScopeProvider>(),
                                                sp.GetRequiredService<TokenSchemeProvider>()));
        }

        /// <summary>
        /// Adds the <see cref="AuthenticationHandler"/> to the <see cref="IHttpClientBuilder"/>.
        /// </summary>
        /// <param name="builder"></param>
        public static IHttpClientBuilder AddSamlServiceIdentityPrefixAuthenticationHandler(this IHttpClientBuilder builder)
        {
            builder.Services.TryAddTransient<SamlScopeProvider>();
            builder.Services.TryAddTransient<SamlSchemeProvider>();
            return builder.AddHttpMessageHandler(
                sp => new AuthenticationHandler(sp.GetRequiredService<CachingImsTokenProvider<ServiceIdentityImsTokenProvider>>(),
                                                sp.GetRequiredService<SamlScopeProvider>(),
                                                sp.GetRequiredService<SamlSchemeProvider>()));
        }

        /// <summary>
        /// Adds the <see cref="AuthenticationHandler"/> with a <see cref="CachingOidcTokenDelegationProvider"/> to the <see cref="IHttpClientBuilder"/>.
        /// Requires that the token provider has been registered using <see cref="ServiceCollectionServiceExtensions.AddOidcTokenDelegationProvider{TUserTokenProvider,TCacheKeyProvider}"/>.
        /// </summary>
        /// <param name="builder"></param>
        /// <param name="scope"></param>
        public static IHttpClientBuilder AddOidcTokenDelegationAuthenticationHandler(this IHttpClientBuilder builder, string scope)
        {
            builder.Services.TryAddTransient<ScopeSchemeProvider>();
            return builder.AddHttpMessageHandler(sp => new AuthenticationHandler(sp.GetRequiredService<CachingOidcTokenDelegationProvider>(),
                                                                                 ActivatorUtilities.CreateInstance<FixedScopeProvider>(sp, scope),
                                                                                 sp.GetRequiredService<ScopeSchemeProvider>()));
        }

        /// <summary>
        /// Adds the <see cref="AuthenticationHandler"/> with a <see cref="CachingOidcClientCredentialsTokenProvider"/> to the <see cref="IHttpClientBuilder"/>.
        /// Requires that the token provider has been registered using <see cref="ServiceCollectionServiceExtensions.AddOidcClientCredentialsTokenProvider"/>.
        /// </summary>
        /// <param name="builder"></param>
        /// <param name="scope"></param>
        public static IHttpClientBuilder AddOidcClientCredentialsAuthenticationHandler(this IHttpClientBuilder builder, string scope)
        {
            builder.Services.TryAddTransient<ScopeSchemeProvider>();
            return builder.AddHttpMessageHandler(sp => new AuthenticationHandler(sp.GetRequiredService<CachingOidcClientCredentialsTokenProvider>(), 
                                                                                 ActivatorUtilities.CreateInstance<FixedScopeProvider>(sp, scope),
                                                                                 sp.GetRequiredService<ScopeSchemeProvider>()));
        }

        /// <summary>
        /// Add token provider <see cref="CachingOidcTokenDelegationProvider"/>, for oidc token delegation.
        /// Token is aquired for user specified in <see cref="IUserTokenProvider"/>. Requires cache in services.
        /// </summary>
        /// <typeparam name="TUserTokenProvider"><see cref="IUserTokenProvider"/> implementation that transforms
        /// third party token into user token</typeparam>
        /// <typeparam name="TCacheKeyProvider"><see cref="ITokenCacheKeyProvider"/> implementation that handles specific cache key required
        /// for current strategy</typeparam>
        /// <param name="services"></param>
        /// <param name="configureAssertionClientOptions"></param>
        public static IServiceCollection AddOidcTokenDelegationProvider<TUserTokenProvider, TCacheKeyProvider>(
            this IServiceCollection services,
            Action<OidcObjectOptions> configureAssertionClientOptions)
            where TUserTokenProvider : class, IUserTokenProvider
            where TCacheKeyProvider : class, ITokenCacheKeyProvider
        {
            services.Configure("OidcTokenDelegationProvider", configureAssertionClientOptions)
                    .AddHttpClient<OidcTokenDelegationProvider>();
            services.TryAddTransient<IUserTokenProvider, TUserTokenProvider>();
            services.TryAddTransient<TCacheKeyProvider>();
            services.TryAddTransient(sp =>
                ActivatorUtilities.CreateInstance<CachingOidcTokenDelegationProvider>(sp,
                    sp.GetRequiredService<OidcTokenDelegationProvider>(),
                    sp.GetRequiredService<TCacheKeyProvider>()));

            return services;
        }
    }
}
