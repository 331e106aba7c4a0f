/*
 * Extends the registry's XML parsing for IMS issuers. The constructor swaps in the IMS issuer
 * factory. ParseTrustedIssuer lets the base parse the common attributes, then adds the
 * searchApiUrl and activeStsUrl attributes, but only when the result is an ImsTrustedIssuer.
 * ParseClaimMapping also requires a searchResultField attribute on each mapping.
 */
using System;
using System.Xml;
namespace Bentley
{
    public class BentleyImsIssuerNameRegistry : BentleyIssuerNameRegistry
    {
        protected override ITrustedIssuer ParseTrustedIssuer(XmlElement trustedIssuerElement)
        {
            ITrustedIssuer trustedIssuer = base.ParseTrustedIssuer(trustedIssuerElement);
            ImsTrustedIssuer imsTrustedIssuer = trustedIssuer as ImsTrustedIssuer;
            // if the trustedIssuer is not of the implmentation of IMS trusted issuer, just return it.
            if (null == imsTrustedIssuer)
                return trustedIssuer;

            XmlAttribute xmlAttribute;

            XmlAttributeCollection attributeCollection = trustedIssuerElement.Attributes;

            // Both URLs are optional; a missing or blank attribute leaves the property at whatever
            // value the issuer already held.
            xmlAttribute = attributeCollection["searchApiUrl"];
            if ((null != xmlAttribute) && (!String.IsNullOrWhiteSpace(xmlAttribute.Value)))
            {
                imsTrustedIssuer.SearchApiUrl = xmlAttribute.Value;
            }

            xmlAttribute = attributeCollection["activeStsUrl"];
            if ((null != xmlAttribute) && (!String.IsNullOrWhiteSpace(xmlAttribute.Value)))
            {
                imsTrustedIssuer.ActiveStsUrl = xmlAttribute.Value;
            }
            return imsTrustedIssuer;
        }

        /// <summary>
        /// Unlike the base version, a node without searchResultField also yields null, so
        /// ParseClaimMappings drops that mapping entirely.
        /// </summary>
        protected override IClaimMapping ParseClaimMapping(XmlNode claimMappingNode)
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
            subnode = claimMappingNode.Attributes["searchResultField"];
            if (null == subnode)
                return null;
            String imsSearchApiResultField = subnode.Value;

            return new ImsClaimMapping(claimTypeUri, claimTypeKey, imsSearchApiResultField);
        }
        public BentleyImsIssuerNameRegistry()
            : base()
        {
            // Runs after the base constructor has set the default factory, so parsing uses the IMS
            // factory in its place.
            m_trustedIssuerFactory = new ImsTrustedIssuerFactory();
        }

    }
}
