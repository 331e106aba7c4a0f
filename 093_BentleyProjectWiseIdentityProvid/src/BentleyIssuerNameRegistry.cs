using System;
using System.Collections.Generic;
using System.Configuration;
using System.IdentityModel.Tokens;
using System.Linq;
using System.Xml;

namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    /// <summary>
    /// Sts certificate thumbprint registry.
    /// </summary>
    public class BentleyIssuerNameRegistry : IssuerNameRegistry
    {
        protected BuddiTrustedIssuerResolver BuddiTrustedIssuerResolver;
        protected ConfigurationBasedIssuerNameRegistry ConfigurationBasedIssuerNameRegistry;
        // we have an issue with resolving certificates when the used url does not match the config section name
        // (i.e. config section name refers to xyz.com, but the actual url is abc.com). This could be solved also
        // on WCF level (as we try to mimic it here), but thumbprint pinning proved to be the best solution to have
        // the token signature validated in the safest way
        // this means whenever we cannot resolve the certificate by distinguished name, we go through the list
        // of trusted issuers and check if there is an issuer for which we can validate the signature
        // it also means we don't really need distinguished name to identify an issuer and it would be enough
        // to find the right one based solely on signature validation
        protected List<ITrustedIssuer> TrustedIssuers;
        protected List<ITrustedIssuer> MetadataTrustedIssuers;
        protected ITrustedIssuerFactory TrustedIssuerFactory;
        protected object RegistryLock;

        /// <summary>
        /// Constructor.
        /// </summary>
        public BentleyIssuerNameRegistry()
        {
            ConfigurationBasedIssuerNameRegistry = null;
            BuddiTrustedIssuerResolver = new BuddiTrustedIssuerResolver();
            TrustedIssuers = new List<ITrustedIssuer>();
            MetadataTrustedIssuers = new List<ITrustedIssuer>();
            RegistryLock = new object();
            TrustedIssuerFactory = new TrustedIssuerFactory();
        }

        /// <summary>
        /// parse a trusted issuer from an xml element
        /// </summary>
        /// <param name="trustedIssuerElement"></param>
        /// <returns></returns>
        protected virtual ITrustedIssuer ParseTrustedIssuer(XmlElement trustedIssuerElement)
        {

            // parse trusted issuer
            XmlAttributeCollection attributes = trustedIssuerElement.Attributes;
            XmlAttribute attribute = attributes["name"];
            if (attribute == null || String.IsNullOrWhiteSpace(attribute.Value))
            {
                throw new ConfigurationErrorsException("Expected 'name' attribute.");
            }
            var trustedIssuer = TrustedIssuerFactory.CreateTrustedIssuer();

            trustedIssuer.IssuerName = attribute.Value;


            attribute = attributes["thumbprint"];
            if (attribute != null && !String.IsNullOrWhiteSpace(attribute.Value))
            {
                trustedIssuer.Thumbprint = attribute.Value;
            }

            attribute = attributes["federationMetadataLocation"];
            if (attribute != null && !String.IsNullOrWhiteSpace(attribute.Value))
            {
                trustedIssuer.FederationMetadataLocation = attribute.Value;
            }
            else if (String.IsNullOrWhiteSpace(trustedIssuer.Thumbprint))
            {
                throw new ConfigurationErrorsException("Expected either 'thumbprint' or 'federationMetadataLocation' attribute.");
            }

            attribute = attributes["requestTimeout"];
            if (attribute != null && !String.IsNullOrWhiteSpace(attribute.Value))
            {
                int metadataRequestTimeout = 10000;
                Int32.TryParse(attribute.Value, out metadataRequestTimeout);
                trustedIssuer.Timeout = metadataRequestTimeout;
            }

            attribute = attributes["retryMetadataUpdateAfter"];
            if (attribute != null && !String.IsNullOrWhiteSpace(attribute.Value))
            {
                int seconds = 600;
                Int32.TryParse(attribute.Value, out seconds);
                trustedIssuer.UpdateFrequency = TimeSpan.FromSeconds(seconds);
            }

            attribute = attributes["lastMetadataAccessTime"];
            if (attribute != null && !String.IsNullOrWhiteSpace(attribute.Value))
            {
                DateTime accessTime;
                if (DateTime.TryParseExact(attribute.Value, "yyyyMMddHHmmssfff", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out accessTime))
                {
                    trustedIssuer.LastMetadataAccess = accessTime;
                }
            }

            attribute = attributes["providerType"];
            if (attribute != null && !String.IsNullOrWhiteSpace(attribute.Value))
            {
                trustedIssuer.ProviderType = attribute.Value;
            }

            if (0 < trustedIssuerElement.ChildNodes.Count)
            {
                ParseClaimMappings(trustedIssuer, trustedIssuerElement.ChildNodes);
            }

            return trustedIssuer;
        }

        /// <summary>
        /// parse a single claim mapping
        /// </summary>
        /// <param name="claimMappingNode"></param>
        /// <returns></returns>
        protected virtual IClaimMapping ParseClaimMapping(XmlNode claimMappingNode)
        {
            if (claimMappingNode == null)
                return null;

            XmlAttribute attribute = claimMappingNode.Attributes["key"];
            if (attribute == null)
                return null;

            string key = attribute.Value;
            attribute = claimMappingNode.Attributes["uri"];
            if (attribute == null)
                return null;

            string uri = attribute.Value;
            return new ClaimMapping(uri, key);
        }

        /// <summary>
        /// Parse claim mappings and add them to the the specified trusted issuer
        /// </summary>
        /// <param name="trustedIssuer"></param>
        /// <param name="trustedIssuerChildNodes"></param>
        protected virtual void ParseClaimMappings(ITrustedIssuer trustedIssuer, XmlNodeList trustedIssuerChildNodes)
        {
            foreach (XmlNode node in trustedIssuerChildNodes)
            {
                if (String.Compare(node.LocalName, "ClaimMappings") == 0)
                {
                    foreach (XmlNode claimMappingNode in node.ChildNodes)
                    {
                        IClaimMapping claimMap = ParseClaimMapping(claimMappingNode as XmlElement);
                        if (claimMap != null)
                            trustedIssuer.AddClaimMapping(claimMap);
                    }
                    break;
                }
            }
        }


        /// <summary>
        /// parse the trusted issuer element
        /// </summary>
        /// <param name="trustedIssuers">the root trustedIssuers config node</param>
        protected virtual void ParseTrustedIssuers(XmlNode trustedIssuers)
        {
            foreach (XmlNode node in trustedIssuers.ChildNodes)
            {
                XmlElement childElement = node as XmlElement;
                if (childElement != null)
                {
                    if (String.Equals("trustedIssuer", childElement.LocalName))
                    {
                        var trustedIssuer = ParseTrustedIssuer(childElement);
                        TrustedIssuers.Add(trustedIssuer);
                        if (!String.IsNullOrEmpty(trustedIssuer.FederationMetadataLocation))
                            MetadataTrustedIssuers.Add(trustedIssuer);
                    }
                    else
                    {
                        throw new ConfigurationErrorsException("Not expected element.");
                    }
                }
            }
        }

        /// <summary>
        /// Returns the name of the issuer of the specified security token.
        /// </summary>
        /// <param name="securityToken">The security token</param>
        /// <returns>The name of the issuer of the specified security token.</returns>
        /// <exception cref="System.ArgumentNullException">securityToken was null.</exception>
        /// <exception cref="System.IdentityModel.Tokens.SecurityTokenException">No instance of System.IdentityModel.Selectors.SecurityTokenResolver that can resolve the issuer name was found.
        /// -or-
        /// An issuer name does not exist for the security token. </exception>
        public override string GetIssuerName(SecurityToken securityToken)
        {
            if (ConfigurationBasedIssuerNameRegistry == null)
            {
                ConfigurationBasedIssuerNameRegistry registry = new ConfigurationBasedIssuerNameRegistry();
                foreach (ITrustedIssuer ti in TrustedIssuers)
                {
                    if (!String.IsNullOrEmpty(ti.Thumbprint) && !registry.ConfiguredTrustedIssuers.ContainsKey(ti.Thumbprint))
                    {
                        registry.AddTrustedIssuer(ti.Thumbprint, ti.IssuerName);
                    }  
                }
                ConfigurationBasedIssuerNameRegistry = registry;
                
            }
            return ConfigurationBasedIssuerNameRegistry.GetIssuerName(securityToken);
        }


        /// <summary>
        /// Loads the trusted issuers from the &lt;trustedIssuers&gt; element, or resolves one through buddi when it is enabled.
        /// </summary>
        /// <param name="xmlNodeList">A list of child nodes below the &lt;issuerNameRegistry:dictionary&gt; element of System.Configuration.SectionHandler</param>
        /// <exception cref="System.Configuration.ConfigurationErrorsException">No configuration provided.</exception>
        public override void LoadCustomConfiguration(XmlNodeList xmlNodeList)
        {
            if (!ConfigurationHelper.IsBuddiEnabled())
            {
                if (xmlNodeList == null || xmlNodeList.Count == 0)
                {
                    throw new ConfigurationErrorsException("No configuration provided.");
                }
                var iterator = xmlNodeList.GetEnumerator();
                while (iterator.MoveNext())
                {
                    XmlNode node = iterator.Current as XmlNode;
                    if (node == null)
                        continue;
                    else if (String.Equals("trustedIssuers", node.LocalName))
                    {
                        ParseTrustedIssuers(node);
                    }
                }
            }
            else
            {
                var trustedIssuer = BuddiTrustedIssuerResolver.TryResolveTrustedIssuerThroughBuddi();
                if (trustedIssuer == null)
                    throw new ConfigurationErrorsException("Could not resolve trusted issuer through buddi.");

                TrustedIssuers.Add(trustedIssuer);
                MetadataTrustedIssuers.Add(trustedIssuer);
            }
        }

        public List<ITrustedIssuer> UpdatableTrustedIssuers
        {
            get
            {
                return MetadataTrustedIssuers;
            }
        }

        public ITrustedIssuer FindTrustedIssuerByName(string issuerName)
        {
            return TrustedIssuerPredicate.FindTrustedIssuerByName(TrustedIssuers, issuerName);
        }
    }
}
