// Stand-in for WIF's federation metadata reader of System.IdentityModel: entity descriptors, their security token
// service roles and the X.509 certificates of their signing keys. The metadata's own signature is not checked.
using System.Collections.Generic;
using System.IdentityModel.Tokens;
using System.IO;
using System.Security.Cryptography.X509Certificates;
using System.ServiceModel.Security;
using System.Xml;

namespace System.IdentityModel.Metadata
{
    public enum KeyType
    {
        Unspecified = 0,
        Signing = 1,
        Encryption = 2,
    }

    public abstract class MetadataBase
    {
    }

    public class EntitiesDescriptor : MetadataBase
    {
        public ICollection<EntityDescriptor> ChildEntities { get; } = new List<EntityDescriptor>();
    }

    public class EntityDescriptor : MetadataBase
    {
        public ICollection<RoleDescriptor> RoleDescriptors { get; } = new List<RoleDescriptor>();
    }

    public class RoleDescriptor
    {
        public ICollection<KeyDescriptor> Keys { get; } = new List<KeyDescriptor>();
    }

    public class SecurityTokenServiceDescriptor : RoleDescriptor
    {
    }

    public class KeyDescriptor
    {
        public KeyType Use { get; set; }
        public SecurityKeyIdentifier KeyInfo { get; set; }
    }

    public class MetadataSerializer
    {
        private const string MetadataNamespace = "urn:oasis:names:tc:SAML:2.0:metadata";
        private const string XsiNamespace = "http://www.w3.org/2001/XMLSchema-instance";
        private const string DsNamespace = "http://www.w3.org/2000/09/xmldsig#";

        /// <summary>
        /// These three settings are kept but used nowhere in this stub, whereas WIF applies them to
        /// the certificate that signed the metadata.
        /// </summary>
        public X509CertificateValidationMode CertificateValidationMode { get; set; }
        public StoreLocation TrustedStoreLocation { get; set; }
        public X509RevocationMode RevocationMode { get; set; }

        public MetadataBase ReadMetadata(Stream stream)
        {
            var document = new XmlDocument();
            using (XmlReader reader = XmlReader.Create(stream, new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit }))
                document.Load(reader);
            return Read(document.DocumentElement);
        }

        private static MetadataBase Read(XmlElement element)
        {
            if (element.NamespaceURI != MetadataNamespace)
                throw new XmlException("Not a federation metadata element: " + element.Name);
            if (element.LocalName == "EntitiesDescriptor")
            {
                var entities = new EntitiesDescriptor();
                foreach (XmlNode child in element.ChildNodes)
                    if (child is XmlElement e && e.NamespaceURI == MetadataNamespace && e.LocalName == "EntityDescriptor")
                        entities.ChildEntities.Add((EntityDescriptor)Read(e));
                return entities;
            }
            if (element.LocalName != "EntityDescriptor")
                throw new XmlException("Not a federation metadata element: " + element.Name);
            var entity = new EntityDescriptor();
            foreach (XmlNode child in element.ChildNodes)
            {
                var e = child as XmlElement;
                if (e == null || e.NamespaceURI != MetadataNamespace || !e.LocalName.EndsWith("Descriptor"))
                    continue;
                string type = e.GetAttribute("type", XsiNamespace);
                // Only a RoleDescriptor whose xsi:type ends in ":SecurityTokenServiceType" gets
                // its own class here. Every other descriptor, identity or service provider
                // descriptors included, comes out as a plain RoleDescriptor, where WIF gives each
                // kind its own class.
                RoleDescriptor role = e.LocalName == "RoleDescriptor" && type.EndsWith(":SecurityTokenServiceType")
                    ? new SecurityTokenServiceDescriptor() : new RoleDescriptor();
                foreach (XmlNode keyNode in e.ChildNodes)
                    if (keyNode is XmlElement k && k.NamespaceURI == MetadataNamespace && k.LocalName == "KeyDescriptor")
                        role.Keys.Add(ReadKey(k));
                entity.RoleDescriptors.Add(role);
            }
            return entity;
        }

        private static KeyDescriptor ReadKey(XmlElement element)
        {
            string use = element.GetAttribute("use");
            var key = new KeyDescriptor
            {
                Use = use == "signing" ? KeyType.Signing : use == "encryption" ? KeyType.Encryption : KeyType.Unspecified,
                KeyInfo = new SecurityKeyIdentifier()
            };
            foreach (XmlElement certificate in element.GetElementsByTagName("X509Certificate", DsNamespace))
                key.KeyInfo.Add(new X509RawDataKeyIdentifierClause(Convert.FromBase64String(certificate.InnerText.Trim())));
            return key;
        }
    }
}
