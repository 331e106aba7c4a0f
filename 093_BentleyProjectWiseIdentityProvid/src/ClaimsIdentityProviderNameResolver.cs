/*
 * Maps either a raw issuer name or a serialized token to the provider type configured for that
 * issuer. It returns null at the first missing piece. It reads the managed and identity
 * configurations and, when asked, pulls the issuer from the token's SAML attributes. It then looks
 * that issuer up in the registry built from the trusted-issuer configuration.
 */
using System;
using System.IdentityModel.Configuration;
using System.IO;
using System.Xml;
using Bentley.ProjectWise.Logging.Managed;

namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    public class ClaimsIdentityProviderNameResolver
    {
        public static string ResolveName(string dataToResolve, bool resolveBySecurityToken)
        {
            var managedConfiguration = ConfigurationHelper.GetManagedConfiguration();
            // Missing configuration is logged and yields null rather than an exception, so callers
            // must handle null.
            if (managedConfiguration == null)
            {
                Log.Debug(Logging.Namespace, typeof(ClaimsIdentityProviderNameResolver),
                    String.Format("Configuration file was not found in {0} location",
                        System.Reflection.Assembly.GetExecutingAssembly().Location));
                return null;
            }

            IdentityConfiguration identityConfiguration = ConfigurationHelper.GetIdentityConfiguration();
            if (identityConfiguration == null)
            {
                Log.Debug(Logging.Namespace, typeof(ClaimsIdentityProviderNameResolver),
                    "IdentityConfig object was not constructed.");
                return null;
            }

            String issuer;
            if (resolveBySecurityToken)
            {
                // DTD processing is prohibited and no XmlResolver is set, so the token XML cannot
                // pull in external entities.
                var token =
                    identityConfiguration.SecurityTokenHandlers.ReadToken(
                        new XmlTextReader(new StringReader(dataToResolve)) { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null });
                var samlAttributes = TokenHelper.RetrieveSamlAssertionAttributes(token);
                issuer = samlAttributes == null ? null : samlAttributes.issuer;
            }
            else
            {
                issuer = dataToResolve;
            }
            if (issuer == null) 
                return null;
            // Only the custom registry supports lookup by name; any other registry type yields
            // null.
            var bentlyIssuerNameRegistry = identityConfiguration.IssuerNameRegistry as BentleyIssuerNameRegistry;
            if (bentlyIssuerNameRegistry == null)
                return null;
            var ti = bentlyIssuerNameRegistry.FindTrustedIssuerByName(issuer);
            if (ti == null)
                return null;
            // An issuer configured without a providerType attribute resolves to the default name.
            return String.IsNullOrEmpty(ti.ProviderType) ? "Bentley IMS" /* default provider type, for backward compatibility*/: ti.ProviderType;
        }
    }
}
