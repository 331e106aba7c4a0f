/*
 * Tests resolving the trusted issuer through a URL lookup service, with one LocalServer answering
 * the lookups, the federation metadata and the user search. Serve writes a relying-party
 * configuration that points the lookup at that server with region 102 and names the issuer name
 * registry the resolver uses. The class shares the "configuration" collection with the other
 * classes that write this configuration, so xUnit does not run them in parallel.
 */
using System;
using System.Linq;
using System.Net;
using Bentley.ProjectWise.IdentityProviderRelyingParty.Core;
using Xunit;

namespace Bentley.ProjectWise.IdentityProviderRP.Core.Tests
{
    [Collection("configuration")]
    public class BuddiTrustedIssuerResolverTests
    {
        const string ClaimsNs = "http://schemas.xmlsoap.org/ws/2005/05/identity/claims";
        /// <summary>
        /// A single signer: its certificate goes into the metadata, and the tokens it issues must
        /// match that certificate.
        /// </summary>
        static readonly TestSts Ims = new TestSts("https://ims.test/");

        // BUDDI, the federation metadata and the IMS search service, all on one local listener.
        static LocalServer Serve(bool withMetadataUrl = true)
        {
            // The handler reads server.Url, so the variable is declared before the LocalServer
            // that captures it is assigned.
            LocalServer server = null;
            server = new LocalServer(request =>
            {
                string path = request.Url.AbsolutePath;
                // Only region 102 is answered; any other lookup falls through to 404.
                if (path == "/WebService/GetUrl" && request.QueryString["region"] == "102")
                {
                    string name = request.QueryString["url"];
                    // Each lookup name maps to a path on this server or a fixed issuer; the
                    // metadata name maps only when withMetadataUrl is set, and unknown names give
                    // null.
                    string url = name == "ActiveSTSAuthServiceUrl" ? server.Url + "sts"
                        : name == "IMS.FederationMetadata.Url" && withMetadataUrl ? server.Url + "FederationMetadata.xml"
                        : name == "IMSProfile.RP" ? "https://ims.test"
                        : name == "IMS.SearchService.URL" ? server.Url : null;
                    // A null url gives resultCount 0 and an empty url string, since concatenating
                    // null yields "".
                    return Tuple.Create(200, "{\"resultInfo\":{\"resultCount\":" + (url == null ? 0 : 1) + "},\"result\":{\"url\":\"" + url + "\"}}");
                }
                // The entityID equals the issuer name, and the signing certificate is the base64
                // of Ims's certificate.
                if (path == "/FederationMetadata.xml")
                    return Tuple.Create(200, "<EntityDescriptor xmlns=\"urn:oasis:names:tc:SAML:2.0:metadata\" entityID=\"https://ims.test/\">"
                        + "<RoleDescriptor xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" xmlns:fed=\"http://docs.oasis-open.org/wsfed/federation/200706\""
                        + " xsi:type=\"fed:SecurityTokenServiceType\" protocolSupportEnumeration=\"http://docs.oasis-open.org/wsfed/federation/200706\">"
                        + "<KeyDescriptor use=\"signing\"><KeyInfo xmlns=\"http://www.w3.org/2000/09/xmldsig#\"><X509Data><X509Certificate>"
                        + Convert.ToBase64String(Ims.Certificate.RawData) + "</X509Certificate></X509Data></KeyInfo></KeyDescriptor>"
                        + "</RoleDescriptor></EntityDescriptor>");
                // The search finds user u1 in the non-federated group Design with id g1.
                if (path == "/token/IMS/User/select")
                    return Tuple.Create(200, "{\"response\":{\"numFound\":1,\"docs\":[{\"UserId\":\"u1\",\"GroupName\":[\"Design\"],\"GroupId\":[\"g1\"],\"IsFederatedGroup\":[false]}]}}");
                return Tuple.Create(404, "");
            });
            RelyingPartyConfig.Write(
                "<add key=\"BuddiUrl\" value=\"" + server.Url + "\"/><add key=\"BuddiRegionCode\" value=\"102\"/>",
                "<issuerNameRegistry type=\"Bentley.ProjectWise.IdentityProviderRelyingParty.Core.BentleyImsIssuerNameRegistry, Bentley.ProjectWise.IdentityProviderRP.Core\"/>");
            return server;
        }

        [Fact]
        public void ResolvesTheImsIssuerThroughBuddi()
        {
            using (var server = Serve())
            {
                // The resolver combines the lookup answers and the metadata into one issuer.
                var issuer = (ImsTrustedIssuer)new BuddiTrustedIssuerResolver().TryResolveTrustedIssuerThroughBuddi();

                Assert.Equal("https://ims.test/", issuer.IssuerName);
                Assert.Equal(Ims.Certificate.Thumbprint, issuer.Thumbprint);
                Assert.Equal(server.Url + "sts", issuer.ActiveStsUrl);
                Assert.Equal(server.Url + "FederationMetadata.xml", issuer.FederationMetadataLocation);
                Assert.Equal(server.Url.TrimEnd('/'), issuer.SearchApiUrl.TrimEnd('/')); // Mono's Url drops the last slash
                // The emailaddress claim URI maps to the key "Email".
                Assert.Equal("Email", issuer.GetClaimTypeKeyForClaimUri(ClaimsNs + "/emailaddress"));
            }
        }

        [Fact]
        public void WithoutTheMetadataUrlNoIssuerIsResolved()
        {
            using (Serve(withMetadataUrl: false))
            {
                // With the metadata lookup returning no result, no issuer is resolved.
                Assert.Null(new BuddiTrustedIssuerResolver().TryResolveTrustedIssuerThroughBuddi());
            }
        }

        [Fact]
        public void ATokenOfTheIssuerFromBuddiGivesItsClaimsAndTheUsersGroups()
        {
            using (var server = Serve())
            {
                var store = new ClaimList();
                // Claims are given as "uri|value" after the subject.
                string token = Ims.Issue("u1", ClaimsNs + "/emailaddress|ann@example.org");

                Assert.True(new ImsBasedClaimsIdentityProvider().ValidateSecurityToken(token, store));

                // The issuer, subject and mapped e-mail come first, then the group name and id
                // from the search.
                Assert.Equal(new[] { "Issuer=https://ims.test/", "NameId=u1", "Email=ann@example.org", "Group=Design", "GroupId=g1" },
                    store.Claims.Select(c => c.Key + "=" + c.Value).ToArray());
                // The last request, the search, carried a SAML authorization.
                Assert.StartsWith("SAML ", server.Authorizations.Last());
            }
        }
    }
}
