/*
 * Finds the relying party identifier. It prefers a non-empty DefaultRealm app setting from the
 * executing assembly's config file. It falls back to the first allowed audience URI in the
 * identity configuration, and returns null if neither exists.
 */
using System;
using System.Configuration;

namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    public class RelyingPartyHelper
    {
        public static string GetIdentifier()
        {
            var config = ConfigurationManager.OpenExeConfiguration(System.Reflection.Assembly.GetExecutingAssembly().Location);
            var appSettings = config.AppSettings.Settings;
            // retrieve relying party id from application settings & override default id
            var element = appSettings["DefaultRealm"];
            // An empty DefaultRealm value counts as absent, so the audience URIs are tried next.
            if (element != null && !String.IsNullOrEmpty(element.Value))
            {
                return element.Value;
            }
            // read audience restiction uris
            var identityConfiguration = ConfigurationHelper.GetIdentityConfiguration();
            if (identityConfiguration != null
                && identityConfiguration.AudienceRestriction != null
                && identityConfiguration.AudienceRestriction.AllowedAudienceUris != null
                && 0 < identityConfiguration.AudienceRestriction.AllowedAudienceUris.Count)
            {
                // Only the first audience is used when several are configured, and it is returned
                // as an absolute URI.
                return identityConfiguration.AudienceRestriction.AllowedAudienceUris[0].AbsoluteUri;
            }

            return null;
        }
    }
}
