/*
 * Stands in for the identity provider that issues tokens in these tests. The constructor runs
 * openssl in a temporary folder to make a key and certificate and bundle them into a
 * password-protected PKCS#12 file. It then loads that file and deletes the folder. Issue writes an
 * assertion as text, parses it, signs it with an enveloped XML signature referring to its
 * AssertionID, and returns the signed XML. The tests trust Certificate's thumbprint and Issuer in
 * the relying-party configuration they write.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Xml;

namespace Bentley.ProjectWise.IdentityProviderRP.Core.Tests
{
    // The test's security token service: a self-signed certificate made with openssl, and SAML 1.1 assertions
    // signed with it.
    sealed class TestSts
    {
        public const string Saml = "urn:oasis:names:tc:SAML:1.0:assertion";
        public readonly X509Certificate2 Certificate;
        public readonly string Issuer;

        public TestSts(string issuer)
        {
            Issuer = issuer;
            // A fresh folder for each instance keeps key files apart, and the finally removes it
            // even when openssl fails, so only the loaded certificate outlives the constructor.
            string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            try
            {
                OpenSsl(dir, "req -x509 -newkey rsa:2048 -nodes -keyout key.pem -out cert.pem -days 2 -subj /CN=TestSts");
                // The key and certificate protection and the MAC algorithm are set explicitly, so
                // the file's format does not depend on the defaults of the openssl in use.
                OpenSsl(dir, "pkcs12 -export -inkey key.pem -in cert.pem -out cert.pfx -passout pass:test -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1");
                Certificate = new X509Certificate2(Path.Combine(dir, "cert.pfx"), "test", X509KeyStorageFlags.Exportable);
            }
            finally
            {
                Directory.Delete(dir, true);
            }
        }

        static void OpenSsl(string dir, string arguments)
        {
            // stderr is read to the end before WaitForExit, so a full error pipe cannot stall the
            // child; on a non-zero exit that text goes into the exception.
            var start = new ProcessStartInfo("openssl", arguments) { WorkingDirectory = dir, UseShellExecute = false, RedirectStandardError = true };
            using (var process = Process.Start(start))
            {
                string error = process.StandardError.ReadToEnd();
                process.WaitForExit();
                if (process.ExitCode != 0)
                    throw new InvalidOperationException("openssl " + arguments + ": " + error);
            }
        }

        class AssertionSignedXml : SignedXml
        {
            public AssertionSignedXml(XmlDocument document) : base(document) { }

            /// <summary>
            /// SignedXml resolves a reference such as #id through Id-style attributes, but the
            /// assertion carries its id as AssertionID. So this override finds the first element
            /// with that attribute value, or null when none matches.
            /// </summary>
            public override XmlElement GetIdElement(XmlDocument document, string idValue)
            {
                return document.SelectNodes("//*[@AssertionID]").OfType<XmlElement>().FirstOrDefault(e => e.GetAttribute("AssertionID") == idValue);
            }
        }

        /// <summary>
        /// A signed assertion of the user's name identifier and attributes (namespace/name, value).
        /// </summary>
        public string Issue(string nameIdentifier, params string[] attributes)
        {
            // The underscore prefix keeps the id a valid XML name, since a GUID's N form may start
            // with a digit.
            string id = "_" + Guid.NewGuid().ToString("N");
            // IssueInstant and NotBefore are set five minutes back and NotOnOrAfter one hour
            // ahead, so the validity window holds the current time with some margin on either
            // side.
            string now = XmlConvert.ToString(DateTime.UtcNow.AddMinutes(-5), XmlDateTimeSerializationMode.Utc);
            string later = XmlConvert.ToString(DateTime.UtcNow.AddHours(1), XmlDateTimeSerializationMode.Utc);
            // Each attribute argument is "namespace/name|value": the part before | is split at its
            // last slash, so "ns/claims/mail|x" gives AttributeName mail, AttributeNamespace
            // ns/claims and value x. An argument without | or a slash throws, and all text is
            // inserted unescaped.
            string xml = "<saml:Assertion xmlns:saml=\"" + Saml + "\" MajorVersion=\"1\" MinorVersion=\"1\" AssertionID=\"" + id
                + "\" Issuer=\"" + Issuer + "\" IssueInstant=\"" + now + "\">"
                + "<saml:Conditions NotBefore=\"" + now + "\" NotOnOrAfter=\"" + later + "\"/>"
                + "<saml:AttributeStatement><saml:Subject><saml:NameIdentifier>" + nameIdentifier + "</saml:NameIdentifier></saml:Subject>"
                + string.Concat(attributes.Select(a => "<saml:Attribute AttributeName=\"" + a.Split('|')[0].Split('/').Last()
                    + "\" AttributeNamespace=\"" + a.Split('|')[0].Substring(0, a.Split('|')[0].LastIndexOf('/'))
                    + "\"><saml:AttributeValue>" + a.Split('|')[1] + "</saml:AttributeValue></saml:Attribute>"))
                + "</saml:AttributeStatement></saml:Assertion>";
            // PreserveWhitespace keeps the parsed text as it is, so the digest computed here
            // matches one computed over the returned string.
            var document = new XmlDocument { PreserveWhitespace = true };
            document.LoadXml(xml);
            var signed = new AssertionSignedXml(document) { SigningKey = Certificate.PrivateKey };
            var reference = new Reference("#" + id);
            // The enveloped transform leaves the Signature out of the digest, since it is appended
            // inside the very assertion it signs; exclusive canonicalization fixes how namespaces
            // are serialized for digesting.
            reference.AddTransform(new XmlDsigEnvelopedSignatureTransform());
            reference.AddTransform(new XmlDsigExcC14NTransform());
            signed.AddReference(reference);
            signed.SignedInfo.CanonicalizationMethod = SignedXml.XmlDsigExcC14NTransformUrl;
            var keyInfo = new KeyInfo();
            // The certificate is carried in KeyInfo alongside the signature.
            keyInfo.AddClause(new KeyInfoX509Data(Certificate));
            signed.KeyInfo = keyInfo;
            signed.ComputeSignature();
            // GetXml returns an element owned by another XmlDocument, so it must be imported
            // before it is appended as the assertion's last child.
            document.DocumentElement.AppendChild(document.ImportNode(signed.GetXml(), true));
            return document.OuterXml;
        }
    }
}
