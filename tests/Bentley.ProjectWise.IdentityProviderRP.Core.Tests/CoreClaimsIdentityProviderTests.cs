/*
 * Tests validating signed tokens against one trusted issuer named in the relying-party
 * configuration, with its thumbprint and claim mappings. The constructor writes that configuration
 * before every test, and the refusal tests read what the provider logged through Refusal. One
 * accepted token shows mapped claims kept and unmapped ones dropped, and three refused tokens
 * leave no Email claim in the store.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography.Xml;
using System.Xml;
using Bentley.ProjectWise.Logging.Managed;
using Bentley.ProjectWise.IdentityProviderRelyingParty.Core;
using Xunit;

namespace Bentley.ProjectWise.IdentityProviderRP.Core.Tests
{
    [Collection("configuration")]
    public class CoreClaimsIdentityProviderTests
    {
        const string ClaimsNs = "http://schemas.xmlsoap.org/ws/2005/05/identity/claims";
        /// <summary>
        /// Static, so the thumbprint written into the configuration belongs to the certificate that
        /// signs the tests' tokens.
        /// </summary>
        static readonly TestSts TrustedSts = new TestSts("https://sts.test/");

        public CoreClaimsIdentityProviderTests()
        {
            // Lists the issuer by name and thumbprint and maps two claim URIs to Email and NameId.
            RelyingPartyConfig.Write(
                "<add key=\"DisableBuddiResolve\" value=\"true\"/>",
                "<issuerNameRegistry type=\"Bentley.ProjectWise.IdentityProviderRelyingParty.Core.BentleyIssuerNameRegistry, Bentley.ProjectWise.IdentityProviderRP.Core\">"
                + "<trustedIssuers><trustedIssuer name=\"https://sts.test/\" thumbprint=\"" + TrustedSts.Certificate.Thumbprint + "\">"
                + "<ClaimMappings><add key=\"Email\" uri=\"" + ClaimsNs + "/emailaddress\"/><add key=\"NameId\" uri=\"" + ClaimsNs + "/nameidentifier\"/></ClaimMappings>"
                + "</trustedIssuer></trustedIssuers></issuerNameRegistry>");
        }

        [Fact]
        public void ATokenOfTheTrustedIssuerGivesTheMappedClaims()
        {
            var store = new ClaimList();
            // The country claim has no mapping, so it is missing from the expected list below.
            string token = TrustedSts.Issue("user-1", ClaimsNs + "/emailaddress|ann@example.org", ClaimsNs + "/country|NL");

            Assert.True(new CoreClaimsIdentityProvider().ValidateSecurityToken(token, store));

            Assert.Equal(new[]
            {
                new KeyValuePair<string, string>("Issuer", "https://sts.test/"),
                new KeyValuePair<string, string>("NameId", "user-1"),
                new KeyValuePair<string, string>("Email", "ann@example.org"),
            }, store.Claims);
        }

        [Fact]
        public void ACommentAmongTheClaimMappingsIsSkipped()
        {
            // Same issuer with only the Email mapping, preceded by an XML comment node.
            RelyingPartyConfig.Write(
                "<add key=\"DisableBuddiResolve\" value=\"true\"/>",
                "<issuerNameRegistry type=\"Bentley.ProjectWise.IdentityProviderRelyingParty.Core.BentleyIssuerNameRegistry, Bentley.ProjectWise.IdentityProviderRP.Core\">"
                + "<trustedIssuers><trustedIssuer name=\"https://sts.test/\" thumbprint=\"" + TrustedSts.Certificate.Thumbprint + "\">"
                + "<ClaimMappings><!-- the user's e-mail --><add key=\"Email\" uri=\"" + ClaimsNs + "/emailaddress\"/></ClaimMappings>"
                + "</trustedIssuer></trustedIssuers></issuerNameRegistry>");
            var store = new ClaimList();

            Assert.True(new CoreClaimsIdentityProvider().ValidateSecurityToken(TrustedSts.Issue("user-1", ClaimsNs + "/emailaddress|ann@example.org"), store));
            Assert.Contains(new KeyValuePair<string, string>("Email", "ann@example.org"), store.Claims);
        }

        [Fact]
        public void ATokenOfAnUntrustedIssuerIsRefused()
        {
            var store = new ClaimList();
            // The same issuer name, signed by a different TestSts from the one whose thumbprint is
            // listed, so the registry does not recognize it.
            string token = new TestSts("https://sts.test/").Issue("user-1", ClaimsNs + "/emailaddress|ann@example.org");

            Assert.Contains("not recognized by the IssuerNameRegistry", Refusal(token, store));
            Assert.DoesNotContain(store.Claims, c => c.Key == "Email");
        }

        [Fact]
        public void AnAlteredTokenIsRefused()
        {
            var store = new ClaimList();
            // The text is changed after signing, so the digest no longer matches.
            string token = TrustedSts.Issue("user-1", ClaimsNs + "/emailaddress|ann@example.org").Replace("ann@", "eve@");

            Assert.Contains("SignatureVerificationFailedException occurred", Refusal(token, store));
            Assert.DoesNotContain(store.Claims, c => c.Key == "Email");
        }

        [Fact]
        public void AGenuineSignatureMovedOntoAnotherAssertionIsRefused()
        {
            var store = new ClaimList();
            // Whitespace is kept so the signed content reserializes unchanged.
            var genuine = new XmlDocument { PreserveWhitespace = true };
            genuine.LoadXml(TrustedSts.Issue("user-1", ClaimsNs + "/emailaddress|ann@example.org"));
            var ns = new XmlNamespaceManager(genuine.NameTable);
            ns.AddNamespace("ds", SignedXml.XmlDsigNamespaceUrl);
            XmlElement signature = (XmlElement)genuine.DocumentElement.SelectSingleNode("ds:Signature", ns);
            // After removal both copies below are unsigned; the signature's only place becomes the
            // end of the forged assertion.
            genuine.DocumentElement.RemoveChild(signature);
            // the forged assertion: another id and claims, the signed one wrapped in its Advice, the signature on it
            var forged = (XmlElement)genuine.DocumentElement.CloneNode(true);
            // The forged assertion carries a new id and eve's address, and holds the genuine
            // assertion inside its Advice.
            forged.SetAttribute("AssertionID", "_forged");
            ((XmlElement)forged.GetElementsByTagName("saml:AttributeValue")[0]).InnerText = "eve@example.org";
            XmlElement advice = genuine.CreateElement("saml", "Advice", TestSts.Saml);
            forged.InsertBefore(advice, forged.FirstChild);
            advice.AppendChild(genuine.DocumentElement.CloneNode(true));
            forged.AppendChild(signature);

            Assert.Contains("SignatureVerificationFailedException occurred", Refusal(forged.OuterXml, store));
            Assert.DoesNotContain(store.Claims, c => c.Key == "Email");
        }

        // Validates a token that must be refused; returns what the provider logged of the refusal.
        static string Refusal(string token, ClaimList store)
        {
            // Entries are captured only while the provider is open, and only those in the core
            // logging namespace are joined, one per line.
            using (var log = new AutoMockLogProvider())
            {
                Assert.False(new CoreClaimsIdentityProvider().ValidateSecurityToken(token, store));
                return string.Join("\n", log.Log.Where(e => e.Namespace == Bentley.ProjectWise.IdentityProviderRelyingParty.Core.Logging.Namespace).Select(e => e.Message));
            }
        }
    }
}
