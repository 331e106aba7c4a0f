// Stand-in for WIF's configuration classes of System.IdentityModel: the system.identityModel section (its default
// identityConfiguration with certificateValidation and an issuerNameRegistry of a given type holding its own
// XML) and IdentityConfiguration, which builds the issuer name registry and the SAML token handler from it.
using System.Configuration;
using System.IdentityModel.Tokens;
using System.Security.Cryptography.X509Certificates;
using System.ServiceModel.Security;
using System.Xml;

namespace System.IdentityModel.Configuration
{
    public class IdentityConfiguration
    {
        public static readonly X509CertificateValidationMode DefaultCertificateValidationMode = X509CertificateValidationMode.PeerOrChainTrust;
        public static readonly X509RevocationMode DefaultRevocationMode = X509RevocationMode.Online;
        public static readonly StoreLocation DefaultTrustedStoreLocation = StoreLocation.LocalMachine;

        public IdentityConfiguration()
        {
            IssuerNameRegistry = new ConfigurationBasedIssuerNameRegistry();
            // WIF's default collection holds handlers for several token types, but this stub's
            // holds only the SAML handler, so a token of any other type finds no handler here.
            SecurityTokenHandlers = new SecurityTokenHandlerCollection { new SamlSecurityTokenHandler() };
        }

        public IssuerNameRegistry IssuerNameRegistry { get; set; }
        public SecurityTokenHandlerCollection SecurityTokenHandlers { get; private set; }
        public X509CertificateValidationMode CertificateValidationMode { get; set; } = DefaultCertificateValidationMode;
        public X509RevocationMode RevocationMode { get; set; } = DefaultRevocationMode;
        public StoreLocation TrustedStoreLocation { get; set; } = DefaultTrustedStoreLocation;
        public AudienceRestriction AudienceRestriction { get; } = new AudienceRestriction();
        public bool IsInitialized { get; protected set; }

        /// <summary>
        /// Takes the settings of the element (the defaults where it is null).
        /// </summary>
        protected void LoadConfiguration(IdentityConfigurationElement element)
        {
            if (element == null)
                return;
            CertificateValidationMode = element.CertificateValidation.CertificateValidationMode;
            RevocationMode = element.CertificateValidation.RevocationMode;
            TrustedStoreLocation = element.CertificateValidation.TrustedStoreLocation;
            // Only the URIs are copied: the collection's mode attribute is read into no setting
            // here, unlike WIF, which takes it into the audience restriction's mode.
            foreach (AudienceUriElement audience in element.AudienceUris)
                AudienceRestriction.AllowedAudienceUris.Add(new Uri(audience.Value, UriKind.RelativeOrAbsolute));
            IssuerNameRegistryElement registry = element.IssuerNameRegistry;
            if (!string.IsNullOrEmpty(registry.Type))
            {
                Type type = Type.GetType(registry.Type, true);
                IssuerNameRegistry = (IssuerNameRegistry)Activator.CreateInstance(type);
                IssuerNameRegistry.LoadCustomConfiguration(registry.ElementsXml);
            }
        }

        /// <summary>
        /// Hands the issuer name registry to the token handlers.
        /// </summary>
        public virtual void Initialize()
        {
            foreach (SecurityTokenHandler handler in SecurityTokenHandlers)
                handler.Configuration = new SecurityTokenHandlerConfiguration
                {
                    IssuerNameRegistry = IssuerNameRegistry,
                    CertificateValidationMode = CertificateValidationMode,
                    RevocationMode = RevocationMode,
                    TrustedStoreLocation = TrustedStoreLocation
                };
            IsInitialized = true;
        }
    }

    public sealed class SystemIdentityModelSection : ConfigurationSection
    {
        [ConfigurationProperty("", IsDefaultCollection = true)]
        public IdentityConfigurationElementCollection IdentityConfigurationElements
        {
            get { return (IdentityConfigurationElementCollection)this[""]; }
        }
    }

    [ConfigurationCollection(typeof(IdentityConfigurationElement), AddItemName = "identityConfiguration", CollectionType = ConfigurationElementCollectionType.BasicMap)]
    public sealed class IdentityConfigurationElementCollection : ConfigurationElementCollection
    {
        public override ConfigurationElementCollectionType CollectionType { get { return ConfigurationElementCollectionType.BasicMap; } }
        protected override string ElementName { get { return "identityConfiguration"; } }
        protected override ConfigurationElement CreateNewElement() { return new IdentityConfigurationElement(); }
        protected override object GetElementKey(ConfigurationElement element) { return ((IdentityConfigurationElement)element).Name; }

        public IdentityConfigurationElement GetElement(string name)
        {
            return (IdentityConfigurationElement)BaseGet(name ?? string.Empty);
        }
    }

    public sealed class IdentityConfigurationElement : ConfigurationElement
    {
        [ConfigurationProperty("name", DefaultValue = "", IsKey = true)]
        public string Name { get { return (string)this["name"]; } }

        [ConfigurationProperty("certificateValidation")]
        public X509CertificateValidationElement CertificateValidation { get { return (X509CertificateValidationElement)this["certificateValidation"]; } }

        [ConfigurationProperty("issuerNameRegistry")]
        public IssuerNameRegistryElement IssuerNameRegistry { get { return (IssuerNameRegistryElement)this["issuerNameRegistry"]; } }

        [ConfigurationProperty("audienceUris")]
        public AudienceUriElementCollection AudienceUris { get { return (AudienceUriElementCollection)this["audienceUris"]; } }

        // Elements of WIF that this stand-in does not read (audienceUris, securityTokenHandlers, ...) are let through.
        protected override bool OnDeserializeUnrecognizedElement(string elementName, XmlReader reader)
        {
            reader.Skip();
            return true;
        }
    }

    public sealed class AudienceUriElementCollection : ConfigurationElementCollection
    {
        [ConfigurationProperty("mode", DefaultValue = "Always")]
        public string Mode { get { return (string)this["mode"]; } }

        protected override ConfigurationElement CreateNewElement() { return new AudienceUriElement(); }
        protected override object GetElementKey(ConfigurationElement element) { return ((AudienceUriElement)element).Value; }
    }

    public sealed class AudienceUriElement : ConfigurationElement
    {
        [ConfigurationProperty("value", IsKey = true, IsRequired = true)]
        public string Value { get { return (string)this["value"]; } }
    }

    public sealed class X509CertificateValidationElement : ConfigurationElement
    {
        [ConfigurationProperty("certificateValidationMode", DefaultValue = X509CertificateValidationMode.PeerOrChainTrust)]
        public X509CertificateValidationMode CertificateValidationMode { get { return (X509CertificateValidationMode)this["certificateValidationMode"]; } }

        [ConfigurationProperty("revocationMode", DefaultValue = X509RevocationMode.Online)]
        public X509RevocationMode RevocationMode { get { return (X509RevocationMode)this["revocationMode"]; } }

        [ConfigurationProperty("trustedStoreLocation", DefaultValue = StoreLocation.LocalMachine)]
        public StoreLocation TrustedStoreLocation { get { return (StoreLocation)this["trustedStoreLocation"]; } }
    }

    /// <summary>
    /// The registry's type and the XML inside the element, which the registry reads itself.
    /// </summary>
    public sealed class IssuerNameRegistryElement : ConfigurationElement
    {
        private readonly XmlDocument m_elements = new XmlDocument();

        public IssuerNameRegistryElement()
        {
            m_elements.AppendChild(m_elements.CreateElement("issuerNameRegistry"));
        }

        [ConfigurationProperty("type", DefaultValue = "")]
        public string Type { get { return (string)this["type"]; } }

        public XmlNodeList ElementsXml { get { return m_elements.DocumentElement.ChildNodes; } }

        protected override bool OnDeserializeUnrecognizedElement(string elementName, XmlReader reader)
        {
            m_elements.DocumentElement.AppendChild(m_elements.ReadNode(reader));
            return true;
        }
    }
}
