/*
 * Builds a WIF issuer name registry from custom XML configuration and answers issuer-name lookups
 * from it. LoadCustomConfiguration finds each trustedIssuers node and hands it to
 * ParseTrustedIssuers. That method turns every trustedIssuer element into an ITrustedIssuer
 * through ParseTrustedIssuer and the factory, and ParseClaimMappings attaches the issuer's claim
 * mappings. Parsed issuers go into m_trustedIssuers, and those with a metadata location also go
 * into m_metadataTrustedIssuers as the same objects. The first GetIssuerName call copies the
 * thumbprint issuers into a ConfigurationBasedIssuerNameRegistry under m_registryLock, so issuers
 * loaded after that call are never looked up.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Globalization;
using System.IdentityModel.Configuration;
using System.IdentityModel.Tokens;
using System.Xml;
namespace Bentley
{
    public class BentleyIssuerNameRegistry : IssuerNameRegistry
    {
        #region Members
        /// <summary>
        /// WIF's default configuration-based issuer name registry. Given a security token, this registry retrieves the issuer name.
        /// </summary>
        protected ConfigurationBasedIssuerNameRegistry m_configurationBasedIssuerNameRegistry;
        /// <summary>
        /// Collection of trusted issuer
        /// </summary>
        protected List<ITrustedIssuer> m_trustedIssuers;
        /// <summary>
        /// Collection of trusted issuers which have the metadata location instead of thumbprint.
        /// </summary>
        protected List<ITrustedIssuer> m_metadataTrustedIssuers;
        /// <summary>
        /// Lock object for WIF's default configuration registry and the two collections.
        /// </summary>
        protected object m_registryLock;
        /// <summary>
        /// The factory for when TrustIssuerNameRegistry creates TrustedIssuer
        /// </summary>
        protected ITrustedIssuerFactory m_trustedIssuerFactory;
        #endregion
        #region Member Functions
        /// <summary>
        /// Parse the XML configuration node about TrustedIssuer.
        /// </summary>
        /// <param name="trustedIssuerElement">The configuration node to parse</param>
        protected virtual ITrustedIssuer ParseTrustedIssuer(XmlElement trustedIssuerElement)
        {
            // The name attribute is mandatory and is checked before the factory is called, so a
            // missing or blank name throws without creating an issuer.
            XmlAttributeCollection attributeCollection = trustedIssuerElement.Attributes;
            XmlAttribute xmlAttribute = attributeCollection["name"];
            if ((null == xmlAttribute) || String.IsNullOrWhiteSpace(xmlAttribute.Value))
            {
                throw new ConfigurationErrorsException("Expected 'name' attribute.");
            }

            // The factory decides the concrete issuer type; a derived registry replaces
            // m_trustedIssuerFactory so that this base parser produces its own type.
            ITrustedIssuer trustedIssuer = m_trustedIssuerFactory.CreateTrustedIssuer();
            trustedIssuer.IssuerName = xmlAttribute.Value;

            // Thumbprint is read before the metadata check so that the else branch below can see
            // whether one was given.
            xmlAttribute = attributeCollection["thumbprint"];
            if ((null != xmlAttribute) && (!String.IsNullOrWhiteSpace(xmlAttribute.Value)))
            {
                trustedIssuer.Thumbprint = xmlAttribute.Value;
            }

            // At least one of thumbprint and federationMetadataLocation must be non-blank, and
            // both may be set. An issuer with only a metadata location has no thumbprint, so
            // GetIssuerName leaves it out of the WIF registry.
            xmlAttribute = attributeCollection["federationMetadataLocation"];
            if ((null != xmlAttribute) && (!String.IsNullOrWhiteSpace(xmlAttribute.Value)))
            {
                trustedIssuer.FederationMetadataLocation = xmlAttribute.Value;
            }
            else if (String.IsNullOrWhiteSpace(trustedIssuer.Thumbprint))
            {
                throw new ConfigurationErrorsException("Expected either 'thumbprint' or 'federationMetadataLocation' attribute.");
            }

            // A requestTimeout that does not parse as an int, such as "ten", leaves Timeout at the
            // value the new issuer already had, because Timeout is assigned only when TryParse
            // succeeds.
            xmlAttribute = attributeCollection["requestTimeout"];
            if ((null != xmlAttribute) && (!String.IsNullOrWhiteSpace(xmlAttribute.Value)))
            {
                int timeout = trustedIssuer.Timeout;
                if (int.TryParse(xmlAttribute.Value, out timeout))
                    trustedIssuer.Timeout = timeout;
            }

            xmlAttribute = attributeCollection["retryMetadataUpdateAfter"];
            if ((null != xmlAttribute) && (!String.IsNullOrWhiteSpace(xmlAttribute.Value)))
            {
                int updateAfter = 600;
                Int32.TryParse(xmlAttribute.Value, out updateAfter);
                // The attribute is read as seconds: "900" becomes a 15-minute UpdateFrequency.
                TimeSpan updateFrequency = TimeSpan.FromSeconds(updateAfter);
                trustedIssuer.UpdateFrequency = updateFrequency;
            }

            xmlAttribute = attributeCollection["lastMetadataAccessTime"];
            if ((null != xmlAttribute) && (!String.IsNullOrWhiteSpace(xmlAttribute.Value)))
            {
                DateTime lastAccessTime = new DateTime();
                // The exact 17-digit format is a four-digit year, two digits each for month, day,
                // 24-hour hour, minute and second, then three for milliseconds, read with the
                // invariant culture. Any other shape leaves LastMetadataAccess unchanged.
                if (DateTime.TryParseExact(xmlAttribute.Value, "yyyyMMddHHmmssfff", CultureInfo.InvariantCulture, DateTimeStyles.None, out lastAccessTime))
                {
                    trustedIssuer.LastMetadataAccess = lastAccessTime;
                }
            }

            xmlAttribute = attributeCollection["providerType"];
            if ((null != xmlAttribute) && (!String.IsNullOrWhiteSpace(xmlAttribute.Value)))
            {
                trustedIssuer.ProviderType = xmlAttribute.Value;
            }

            // The child nodes of trustedIssuer carry the claim mappings; an element with no
            // children skips this step.
            if ((null != trustedIssuerElement.ChildNodes) && (0 < trustedIssuerElement.ChildNodes.Count))
            {
                ParseClaimMappings(trustedIssuer, trustedIssuerElement.ChildNodes);
            }

            return trustedIssuer;
        }

        /// <summary>
        /// Returns null, which makes the caller skip the node, when the node is null or lacks a key
        /// or uri attribute; empty attribute values are still accepted.
        /// </summary>
        protected virtual IClaimMapping ParseClaimMapping(XmlNode claimMappingNode)
        {
            if (null == claimMappingNode)
                return null;
            XmlAttribute subnode = claimMappingNode.Attributes["key"];
            if (null == subnode)
                return null;
            String claimTypeKey = subnode.Value;
            subnode = claimMappingNode.Attributes["uri"];
            if (null == subnode)
                return null;
            String claimTypeUri = subnode.Value;

            return new ClaimMapping(claimTypeUri, claimTypeKey);
        }

        protected virtual void ParseClaimMappings(ITrustedIssuer trustedIssuer, XmlNodeList trustedIssuerChildNodes)
        {
            foreach (XmlNode childNode in trustedIssuerChildNodes)
            {
                // Only the first child named exactly ClaimMappings (case-sensitive) is used; the
                // break stops at it, and children with other names are passed over.
                if (0 == String.Compare(childNode.LocalName, "ClaimMappings"))
                {
                    IClaimMapping claimMapping;
                    foreach (XmlNode claimMappingNode in childNode.ChildNodes)
                    {
                        // The call goes through this, so a derived registry's override can build
                        // its own mapping type.
                        claimMapping = this.ParseClaimMapping(claimMappingNode);
                        if (null != claimMapping)
                            trustedIssuer.AddClaimMapping(claimMapping);
                    }
                    break;
                }

            }
        }

        /// <summary>
        /// Parse the configuration section about all the trusted issuers.
        /// </summary>
        /// <param name="trustedIssuers">The configuration node about all the trusted issuers</param>
        protected virtual void ParseTrustedIssuers(XmlNode trustedIssuers)
        {
            ITrustedIssuer trustedIssuer;
            foreach (XmlNode xmlNode in trustedIssuers.ChildNodes)
            {
                // Non-element children such as comments and whitespace are skipped, but any
                // element not named trustedIssuer throws.
                XmlElement trustedIssuerElement = xmlNode as XmlElement;
                if (null != trustedIssuerElement)
                {
                    if (String.Equals(trustedIssuerElement.LocalName, "trustedIssuer"))
                    {
                        trustedIssuer = this.ParseTrustedIssuer(trustedIssuerElement);
                        // Issuers are appended with no duplicate check, so two elements with the
                        // same name both end up in the list.
                        m_trustedIssuers.Add(trustedIssuer);

                        // The same object goes into both lists, so changes made through
                        // UpdatableTrustedIssuers are visible through the main list too.
                        if (!String.IsNullOrEmpty(trustedIssuer.FederationMetadataLocation))
                        {
                            m_metadataTrustedIssuers.Add(trustedIssuer);
                        }
                    }
                    else
                    {
                        throw new ConfigurationErrorsException("Not expected element.");
                    }
                }
            }
        }
        #endregion
        #region Default Member Functions
        /// <summary>
        /// Default constructor.
        /// Set WIF's default configuration registry to null, create the two collections and the lock, and set trustedIssuerFactory to default factory.
        /// </summary>
        public BentleyIssuerNameRegistry()
        {
            m_configurationBasedIssuerNameRegistry = null;
            m_trustedIssuers = new List<ITrustedIssuer>();
            m_metadataTrustedIssuers = new List<ITrustedIssuer>();

            m_registryLock = new object();

            // This is the default factory; a derived constructor runs after this line and can
            // replace it before any configuration is parsed.
            m_trustedIssuerFactory = new TrustedIssuerFactory();
        }

        /// <summary>
        /// WIF framework method: basically call WIF's default ConfigurationBasedIssuerNameRegistry's GetIssuerName method to retrieve the issuer name.
        /// </summary>
        public override string GetIssuerName(SecurityToken securityToken)
        {
            // Double-checked lazy build. The unlocked test avoids the lock once the registry
            // exists, and the second test under the lock stops two first callers from both
            // building it.
            if (null == m_configurationBasedIssuerNameRegistry)
            {
                using (new Lock(m_registryLock))
                {
                    if (null == m_configurationBasedIssuerNameRegistry)
                    {
                        ConfigurationBasedIssuerNameRegistry registry = new ConfigurationBasedIssuerNameRegistry();

                        // Issuers without a thumbprint are skipped. When two issuers share a
                        // thumbprint, the first in list order keeps it, because the ContainsKey
                        // check stops a second AddTrustedIssuer.
                        foreach (ITrustedIssuer trustedIssuer in m_trustedIssuers)
                        {
                            if (!String.IsNullOrWhiteSpace(trustedIssuer.Thumbprint) && !registry.ConfiguredTrustedIssuers.ContainsKey(trustedIssuer.Thumbprint))
                            {
                                registry.AddTrustedIssuer(trustedIssuer.Thumbprint, trustedIssuer.IssuerName);
                            }
                        }

                        // The registry is fully filled before Volatile.Write publishes it, so a
                        // thread that sees the field non-null sees all of its contents.
                        System.Threading.Volatile.Write(ref m_configurationBasedIssuerNameRegistry, registry);
                    }
                }
            }

            IssuerNameRegistry reg = m_configurationBasedIssuerNameRegistry as IssuerNameRegistry;
            // The lookup is handed to WIF's registry, which maps the token's signing certificate
            // thumbprint to the configured issuer name.
            return reg.GetIssuerName(securityToken);
        }

        /// <summary>
        /// Loads the trusted issuers from the custom configuration of the registry.
        /// </summary>
        public override void LoadCustomConfiguration(XmlNodeList xmlNodeList)
        {
            // A null or empty node list throws. Otherwise only nodes whose local name is
            // trustedIssuers are parsed and other nodes are ignored; several such sections all add
            // to the same lists.
            if ((null != xmlNodeList) && (0 != xmlNodeList.Count))
            {
                foreach (XmlNode xmlNode in xmlNodeList)
                {
                    XmlNode xmlNodeContainingIssuerNames = xmlNode as XmlNode;
                    if ((null != xmlNodeContainingIssuerNames) && String.Equals(xmlNodeContainingIssuerNames.LocalName, "trustedIssuers"))
                    {
                        ParseTrustedIssuers(xmlNodeContainingIssuerNames);
                    }
                }
            }
            else
            {
                throw new ConfigurationErrorsException("No configuration provided.");
            }
        }
        /// <summary>
        /// Lists the trusted issuers that can be updated from metadata
        /// </summary>
        public List<ITrustedIssuer> UpdatableTrustedIssuers
        {
            // Returns the live list, not a copy.
            get { return m_metadataTrustedIssuers; }
        }
        /// <summary>
        /// Finds a trusted issuer by name
        /// </summary>
        /// <param name="issuerName">name of issuer to find</param>
        /// <returns>ITrustedIssure instance, or null if not found.</returns>
        public ITrustedIssuer FindTrustedIssuerByName(string issuerName)
        {
            // Searches every parsed issuer, not only those with a metadata location.
            return ITrustedIssuer.FindTrustedIssuerByName(m_trustedIssuers, issuerName);
        }
        #endregion
    }
}
