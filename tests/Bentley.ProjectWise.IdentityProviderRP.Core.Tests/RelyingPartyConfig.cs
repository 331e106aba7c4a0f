using System.Collections.Generic;
using System.IO;
using Bentley.ProjectWise.IdentityProviderRelyingParty.Core;

namespace Bentley.ProjectWise.IdentityProviderRP.Core.Tests
{
    // The claims store that the relying-party module hands in.
    sealed class ClaimList : IClaimStore
    {
        public readonly List<KeyValuePair<string, string>> Claims = new List<KeyValuePair<string, string>>();
        public void AddClaim(string key, string value) { Claims.Add(new KeyValuePair<string, string>(key, value)); }
    }

    // The relying party's configuration file beside the core assembly, where the code looks for it. The issuers are
    // pinned by thumbprint, so the signing certificates' chains are not checked.
    static class RelyingPartyConfig
    {
        public static void Write(string appSettings, string identityConfiguration)
        {
            string path = typeof(CoreClaimsIdentityProvider).Assembly.Location + ".config";
            File.WriteAllText(path,
                "<?xml version=\"1.0\" encoding=\"utf-8\"?><configuration><configSections>"
                + "<section name=\"system.identityModel\" type=\"System.IdentityModel.Configuration.SystemIdentityModelSection, System.IdentityModel\"/>"
                + "</configSections><appSettings>" + appSettings + "</appSettings>"
                + "<system.identityModel><identityConfiguration><certificateValidation certificateValidationMode=\"None\"/>" + identityConfiguration + "</identityConfiguration></system.identityModel>"
                + "</configuration>");
        }
    }
}
