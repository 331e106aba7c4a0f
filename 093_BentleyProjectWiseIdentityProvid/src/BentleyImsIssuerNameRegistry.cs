/*
 * Extends the configuration-driven issuer registry so that the issuers it builds are IMS variants
 * carrying two optional URLs, and each claim mapping also carries a search-result field. The
 * constructor swaps in an IMS factory, which the base parser then uses to create every issuer. The
 * override lets the base read the shared attributes and child claim mappings first; those mappings
 * already come from the override here, through the virtual call. It then adds the IMS-only
 * attributes.
 */
using System;
using System.IdentityModel.Tokens;
using System.Xml;

namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    public class BentleyImsIssuerNameRegistry : BentleyIssuerNameRegistry
    {
        public BentleyImsIssuerNameRegistry()
        {
            // Runs after the base constructor has set a plain factory, and replaces it; it must be
            // in place before any configuration is parsed.
            TrustedIssuerFactory = new ImsTrustedIssuerFactory();
        }

        protected override ITrustedIssuer ParseTrustedIssuer(XmlElement trustedIssuerElement)
        {
            ITrustedIssuer ti = base.ParseTrustedIssuer(trustedIssuerElement);
            var imsTrustedIssuer = ti as ImsTrustedIssuer;
            // If the factory produced some other issuer type, that issuer is returned with only
            // the base attributes.
            if (imsTrustedIssuer == null)
                return ti;
            imsTrustedIssuer.IssuerName = imsTrustedIssuer.IssuerName;

            XmlAttributeCollection attributes = trustedIssuerElement.Attributes;
            XmlAttribute attribute = attributes["searchApiUrl"];
            // A blank or missing attribute leaves the property unset instead of storing an empty
            // string.
            if (attribute != null && !String.IsNullOrWhiteSpace(attribute.Value))
            {
                imsTrustedIssuer.SearchApiUrl = attribute.Value;
            }
            attribute = attributes["activeStsUrl"];
            if (attribute != null && !String.IsNullOrWhiteSpace(attribute.Value))
            {
                imsTrustedIssuer.ActiveStsUrl = attribute.Value;
            }
            return imsTrustedIssuer;
        }

        protected override IClaimMapping ParseClaimMapping(XmlNode claimMappingNode)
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


            attribute = claimMappingNode.Attributes["searchResultField"];
            // A missing searchResultField attribute drops the whole mapping; ParseClaimMappings
            // skips nulls, so that claim type goes unmapped.
            if (attribute == null)
                return null;
            string searchResultField = attribute.Value;

            return new ImsClaimMapping(uri, key, searchResultField);
        }
    }
}
