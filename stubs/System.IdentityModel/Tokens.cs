// Stand-in for the WIF token classes of System.IdentityModel that the identity provider core (093) uses: SAML 1.1
// assertions signed with an enveloped XML signature, the X.509 signing token, issuer name registries and the
// handler collection. The SAML handler checks the signature, the signing certificate as configured, the issuer
// (through the registry) and the lifetime.
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Linq;
using System.Security.Claims;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.ServiceModel.Security;
using System.Xml;

namespace System.ServiceModel.Security
{
    public enum X509CertificateValidationMode
    {
        None = 0,
        PeerTrust = 1,
        ChainTrust = 2,
        PeerOrChainTrust = 3,
        Custom = 4,
    }
}

namespace System.IdentityModel
{
    public class SignatureVerificationFailedException : Tokens.SecurityTokenException
    {
        public SignatureVerificationFailedException(string message) : base(message) { }
    }
}

namespace System.IdentityModel.Tokens
{
    public class SecurityTokenException : Exception
    {
        public SecurityTokenException(string message) : base(message) { }
    }

    public class SecurityTokenValidationException : SecurityTokenException
    {
        public SecurityTokenValidationException(string message) : base(message) { }
    }

    public class EncryptedTokenDecryptionFailedException : SecurityTokenException
    {
        public EncryptedTokenDecryptionFailedException(string message) : base(message) { }
    }

    /// <summary>
    /// The System.IdentityModel SecurityToken declares abstract Id, SecurityKeys, ValidFrom and
    /// ValidTo members. This stub declares none, so a token here carries no lifetime or keys of its
    /// own.
    /// </summary>
    public abstract class SecurityToken
    {
    }

    public class X509SecurityToken : SecurityToken
    {
        public X509SecurityToken(X509Certificate2 certificate) { Certificate = certificate; }
        public X509Certificate2 Certificate { get; }
    }

    public abstract class SamlStatement
    {
    }

    public class SamlAttribute
    {
        public string Name { get; set; }
        public string Namespace { get; set; }
        public IList<string> AttributeValues { get; } = new List<string>();
    }

    public class SamlAttributeStatement : SamlStatement
    {
        public string NameIdentifier { get; set; }
        public IList<SamlAttribute> Attributes { get; } = new List<SamlAttribute>();
    }

    public partial class SamlAssertion
    {
        public string Issuer { get; set; }
        /// <summary>
        /// In System.IdentityModel the lifetime sits in the assertion's Conditions (a
        /// SamlConditions object), not on SamlAssertion itself. This stub keeps it directly, and
        /// its defaults leave the range unbounded.
        /// </summary>
        public DateTime NotBefore { get; set; } = DateTime.MinValue;
        public DateTime NotOnOrAfter { get; set; } = DateTime.MaxValue;
        public IList<SamlStatement> Statements { get; } = new List<SamlStatement>();
        public X509SecurityToken SigningToken { get; set; }
    }

    public class SamlSecurityToken : SecurityToken
    {
        public SamlSecurityToken(SamlAssertion assertion) { Assertion = assertion; }
        public SamlAssertion Assertion { get; }
    }

    public abstract class IssuerNameRegistry
    {
        public abstract string GetIssuerName(SecurityToken securityToken);

        public virtual void LoadCustomConfiguration(XmlNodeList nodelist)
        {
        }
    }

    /// <summary>
    /// Trusts the signing certificates whose thumbprints it holds.
    /// </summary>
    public class ConfigurationBasedIssuerNameRegistry : IssuerNameRegistry
    {
        private readonly Dictionary<string, string> m_trustedIssuers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        public IDictionary<string, string> ConfiguredTrustedIssuers { get { return m_trustedIssuers; } }

        public void AddTrustedIssuer(string certificateThumbprint, string name)
        {
            m_trustedIssuers.Add(certificateThumbprint.Replace(" ", ""), name);
        }

        /// <summary>
        /// The library throws ArgumentNullException for a null token. Here a null token just gives
        /// null, because the as cast yields null.
        /// </summary>
        public override string GetIssuerName(SecurityToken securityToken)
        {
            var x509 = securityToken as X509SecurityToken;
            string name;
            return x509 != null && m_trustedIssuers.TryGetValue(x509.Certificate.Thumbprint, out name) ? name : null;
        }
    }

    public class AudienceRestriction
    {
        public Collection<Uri> AllowedAudienceUris { get; } = new Collection<Uri>();
    }

    public class SecurityTokenHandlerConfiguration
    {
        public IssuerNameRegistry IssuerNameRegistry { get; set; } = new ConfigurationBasedIssuerNameRegistry();
        public X509CertificateValidationMode CertificateValidationMode { get; set; } = X509CertificateValidationMode.PeerOrChainTrust;
        public X509RevocationMode RevocationMode { get; set; } = X509RevocationMode.Online;
        public StoreLocation TrustedStoreLocation { get; set; } = StoreLocation.LocalMachine;

        /// <summary>
        /// Whether the signing certificate passes the configured validation: trusted as a peer (in the TrustedPeople
        /// store), through its chain, either, or without a check (None).
        /// </summary>
        public bool IsCertificateValid(X509Certificate2 certificate)
        {
            X509CertificateValidationMode mode = CertificateValidationMode;
            if (mode == X509CertificateValidationMode.None)
                return true;
            if (mode == X509CertificateValidationMode.PeerTrust || mode == X509CertificateValidationMode.PeerOrChainTrust)
            {
                var store = new X509Store(StoreName.TrustedPeople, TrustedStoreLocation);
                store.Open(OpenFlags.ReadOnly);
                try
                {
                    if (store.Certificates.Find(X509FindType.FindByThumbprint, certificate.Thumbprint, false).Count > 0)
                        return true;
                }
                finally
                {
                    store.Close();
                }
            }
            if (mode == X509CertificateValidationMode.ChainTrust || mode == X509CertificateValidationMode.PeerOrChainTrust)
            {
                var chain = new X509Chain();
                chain.ChainPolicy.RevocationMode = RevocationMode;
                return chain.Build(certificate);
            }
            // Custom mode falls through to here and fails. The library's configuration instead
            // hands Custom to the validator set in its CertificateValidator property, which this
            // stub does not have.
            return false;
        }
    }

    public abstract partial class SecurityTokenHandler
    {
        public SecurityTokenHandlerConfiguration Configuration { get; set; }
        public abstract bool CanReadToken(XmlReader reader);
        public abstract SecurityToken ReadToken(XmlReader reader);
        public abstract bool CanValidateToken(SecurityToken token);
        public abstract ReadOnlyCollection<ClaimsIdentity> ValidateToken(SecurityToken token);
    }

    /// <summary>
    /// Reads and validates SAML 1.1 assertions.
    /// </summary>
    public partial class SamlSecurityTokenHandler : SecurityTokenHandler
    {
        public const string Assertion11Namespace = "urn:oasis:names:tc:SAML:1.0:assertion";

        public override bool CanReadToken(XmlReader reader)
        {
            reader.MoveToContent();
            return reader.IsStartElement("Assertion", Assertion11Namespace);
        }

        public override SecurityToken ReadToken(XmlReader reader)
        {
            var document = new XmlDocument { PreserveWhitespace = true };
            document.Load(reader);
            XmlElement root = document.DocumentElement;
            if (root == null || root.LocalName != "Assertion" || root.NamespaceURI != Assertion11Namespace)
                throw new SecurityTokenException("The token is not a SAML 1.1 assertion.");

            var assertion = new SamlAssertion { Issuer = root.GetAttribute("Issuer"), SourceData = root };
            var ns = new XmlNamespaceManager(document.NameTable);
            ns.AddNamespace("saml", Assertion11Namespace);
            ns.AddNamespace("ds", SignedXml.XmlDsigNamespaceUrl);
            var conditions = root.SelectSingleNode("saml:Conditions", ns) as XmlElement;
            if (conditions != null)
            {
                if (conditions.HasAttribute("NotBefore"))
                    assertion.NotBefore = XmlConvert.ToDateTime(conditions.GetAttribute("NotBefore"), XmlDateTimeSerializationMode.Utc);
                if (conditions.HasAttribute("NotOnOrAfter"))
                    assertion.NotOnOrAfter = XmlConvert.ToDateTime(conditions.GetAttribute("NotOnOrAfter"), XmlDateTimeSerializationMode.Utc);
            }
            foreach (XmlElement statementElement in root.SelectNodes("saml:AttributeStatement", ns))
            {
                var statement = new SamlAttributeStatement
                {
                    NameIdentifier = statementElement.SelectSingleNode("saml:Subject/saml:NameIdentifier", ns)?.InnerText
                };
                foreach (XmlElement attributeElement in statementElement.SelectNodes("saml:Attribute", ns))
                {
                    var attribute = new SamlAttribute
                    {
                        Name = attributeElement.GetAttribute("AttributeName"),
                        Namespace = attributeElement.GetAttribute("AttributeNamespace")
                    };
                    foreach (XmlElement value in attributeElement.SelectNodes("saml:AttributeValue", ns))
                        attribute.AttributeValues.Add(value.InnerText);
                    statement.Attributes.Add(attribute);
                }
                assertion.Statements.Add(statement);
            }

            var signature = root.SelectSingleNode("ds:Signature", ns) as XmlElement;
            if (signature != null)
            {
                var signedXml = new AssertionSignedXml(root);
                signedXml.LoadXml(signature);
                X509Certificate2 certificate = signedXml.KeyInfo.OfType<KeyInfoX509Data>()
                    .SelectMany(data => data.Certificates.Cast<X509Certificate>()).Select(c => new X509Certificate2(c)).FirstOrDefault();
                if (certificate == null || !signedXml.CoversOnly(root.GetAttribute("AssertionID")) || !signedXml.CheckSignature(certificate, true))
                    throw new SignatureVerificationFailedException("The signature of the SAML assertion is not valid.");
                assertion.SigningToken = new X509SecurityToken(certificate);
            }
            return new SamlSecurityToken(assertion);
        }

        public override bool CanValidateToken(SecurityToken token)
        {
            return token is SamlSecurityToken;
        }

        public override ReadOnlyCollection<ClaimsIdentity> ValidateToken(SecurityToken token)
        {
            SamlAssertion assertion = ((SamlSecurityToken)token).Assertion;
            if (assertion.SigningToken == null)
                throw new SecurityTokenValidationException("The SAML assertion is not signed.");
            // The library's handler also checks the assertion's audience against
            // AudienceRestriction and can detect replayed tokens. This stub does neither, so
            // AllowedAudienceUris never affects the result.
            SecurityTokenHandlerConfiguration configuration = Configuration ?? new SecurityTokenHandlerConfiguration();
            if (!configuration.IsCertificateValid(assertion.SigningToken.Certificate))
                throw new SecurityTokenValidationException("The signing certificate is not trusted (" + configuration.CertificateValidationMode + ").");
            string issuer = configuration.IssuerNameRegistry.GetIssuerName(assertion.SigningToken);
            if (string.IsNullOrEmpty(issuer))
                throw new SecurityTokenException("The issuer of the security token was not recognized by the IssuerNameRegistry.");
            DateTime now = DateTime.UtcNow;
            // The library allows a clock skew on both bounds (MaxClockSkew, five minutes by
            // default). This stub compares the bounds exactly, so an assertion is rejected right
            // up to the instant of NotBefore.
            if (now < assertion.NotBefore || now >= assertion.NotOnOrAfter)
                throw new SecurityTokenValidationException("The SAML assertion is not valid at " + now.ToString("o", CultureInfo.InvariantCulture) + ".");

            var identity = new ClaimsIdentity("Federation");
            foreach (SamlAttributeStatement statement in assertion.Statements.OfType<SamlAttributeStatement>())
            {
                if (!string.IsNullOrEmpty(statement.NameIdentifier))
                    identity.AddClaim(new Claim(ClaimTypes.NameIdentifier, statement.NameIdentifier, ClaimValueTypes.String, issuer));
                foreach (SamlAttribute attribute in statement.Attributes)
                    foreach (string value in attribute.AttributeValues)
                        identity.AddClaim(new Claim(attribute.Namespace + "/" + attribute.Name, value, ClaimValueTypes.String, issuer));
            }
            return new ReadOnlyCollection<ClaimsIdentity>(new[] { identity });
        }
    }

    // A SAML 1.1 assertion names its id in AssertionID, which SignedXml does not look for by itself. The signature
    // must cover the assertion being read: its one reference names that assertion's own id, which resolves to it
    // alone, so that a genuine signature moved onto another assertion (wrapping the signed one) fails.
    internal class AssertionSignedXml : SignedXml
    {
        private readonly XmlElement m_assertion;

        public AssertionSignedXml(XmlElement element) : base(element) { m_assertion = element; }

        public bool CoversOnly(string assertionId)
        {
            return !string.IsNullOrEmpty(assertionId) && SignedInfo.References.Count == 1
                && ((Reference)SignedInfo.References[0]).Uri == "#" + assertionId;
        }

        public override XmlElement GetIdElement(XmlDocument document, string idValue)
        {
            return m_assertion.GetAttribute("AssertionID") == idValue ? m_assertion : null;
        }
    }

    public partial class SecurityTokenHandlerCollection : Collection<SecurityTokenHandler>
    {
        public SecurityToken ReadToken(XmlReader reader)
        {
            foreach (SecurityTokenHandler handler in this)
                if (handler.CanReadToken(reader))
                    return handler.ReadToken(reader);
            return null;
        }

        public ReadOnlyCollection<ClaimsIdentity> ValidateToken(SecurityToken token)
        {
            foreach (SecurityTokenHandler handler in this)
                if (handler.CanValidateToken(token))
                    return handler.ValidateToken(token);
            throw new SecurityTokenException("No handler can validate the token.");
        }
    }

    public class X509RawDataKeyIdentifierClause
    {
        private readonly byte[] m_rawData;
        public X509RawDataKeyIdentifierClause(byte[] rawData) { m_rawData = rawData; }
        public byte[] GetX509RawData() { return (byte[])m_rawData.Clone(); }
    }

    public class SecurityKeyIdentifier : List<object>
    {
        public bool TryFind<TClause>(out TClause clause) where TClause : class
        {
            clause = this.OfType<TClause>().FirstOrDefault();
            return clause != null;
        }
    }
}
