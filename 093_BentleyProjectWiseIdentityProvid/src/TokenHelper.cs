using System;
using System.IdentityModel.Configuration;
using System.IdentityModel.Tokens;
using System.IO;
using System.Linq;
using System.Security.Claims;
using System.Xml;
using Bentley.ProjectWise.Logging.Managed;

namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    /// <summary>
    /// Static class used to aid in decoding and reading iTS tokens
    /// </summary>
    public static class TokenHelper
    {
        /// <summary>
        /// Class containing the decoded items from the class.
        /// </summary>
        public class TokenAttributes
        {
            /// <summary>
            /// Issuer
            /// </summary>
            public string issuer = null;

            /// <summary>
            /// Ims User Id.
            /// </summary>
            public Guid imsId = Guid.Empty;

            /// <summary>
            /// The country ISO for the user's country.
            /// </summary>
            public string countryIso = null;

            /// <summary>
            /// The numerical ID for the user's ultimate site.
            /// </summary>
            public long ultimateId = 0;
        }

        /// <summary>
        /// Extracts the Assertion data from security token
        /// </summary>
        /// <param name="securityToken">Recovered Security Token For STS</param>
        /// <returns>TokenAttributes Retrieved From Token</returns>
        public static TokenAttributes RetrieveSamlAssertionAttributes(SecurityToken securityToken)
        {
            if (securityToken == null)
            {
                Log.Debug("pwise.security.sts", typeof(TokenHelper), "Passed security token object is null. Cannot retrieve Issuer assertion.");
                return null;
            }

            SamlSecurityToken casted = securityToken as SamlSecurityToken;
            if (casted?.Assertion == null)
            {
                Log.Debug("pwise.security.sts", typeof(TokenHelper), "Couldn't cast the passed security token into SamlSecurityToken. Cannot retrieve Issuer assertion.");
                return null;
            }

            TokenAttributes attributes = new TokenAttributes();
            attributes.issuer = casted.Assertion.Issuer;

            SamlAttributeStatement samlAttributes = casted.Assertion.Statements.FirstOrDefault() as SamlAttributeStatement;
            if (samlAttributes?.Attributes == null)
                return attributes;

            foreach (SamlAttribute attribute in samlAttributes.Attributes)
            {
                if (attribute.AttributeValues == null)
                    continue;

                string value = attribute.AttributeValues.FirstOrDefault();
                if (value == null)
                    continue;

                try
                {
                    switch (attribute.Name)
                    {
                        case "userid":
                            attributes.imsId = Guid.Parse(value);
                            break;
                        case "countryiso":
                            attributes.countryIso = value;
                            break;
                        case "ultimatesite":
                            attributes.ultimateId = Int64.Parse(value);
                            break;
                        default:
                            break;
                    }
                }
                catch (Exception)
                {
                }
            }

            return attributes;
        }

        /// <summary>
        /// Given an IMS Conent token and identity configuration object, returns the parsed attributes.
        /// </summary>
        /// <param name="tokenString">Encoded Token</param>
        /// <param name="identityConfiguration">Identity Config Object</param>
        /// <returns>Token Attributes</returns>
        public static TokenAttributes GetTokenAttributes(string tokenString, IdentityConfiguration identityConfiguration)
        {
            if (identityConfiguration == null)
            {
                Log.Debug("pwise.security.sts", typeof(TokenHelper), "IdentityConfig object was not constructed.");
                return null;
            }

            // Take the decoded message and pull out the claims
            SecurityToken decodedToken = identityConfiguration.SecurityTokenHandlers.ReadToken(new XmlTextReader(new StringReader(tokenString)) { DtdProcessing = DtdProcessing.Prohibit });

            return RetrieveSamlAssertionAttributes(decodedToken);
        }
    }
}
