// Stand-in for the WIF members that the upload client (026) calls to take the token its security token service
// issues: the default handler collection, reading through the collection, the handler for a token, the generic XML
// token, and writing a SAML assertion back out. An assertion that was read is written as it was read, so that its
// signature still holds.
using System.Xml;

namespace System.IdentityModel.Tokens
{
    public class GenericXmlSecurityToken : SecurityToken
    {
        public GenericXmlSecurityToken(XmlElement tokenXml) { TokenXml = tokenXml; }
        public XmlElement TokenXml { get; }
    }

    public partial class SamlAssertion
    {
        /// <summary>The assertion's element as it was read, signature included.</summary>
        public XmlElement SourceData { get; set; }
    }

    public abstract partial class SecurityTokenHandler
    {
        public virtual void WriteToken(XmlWriter writer, SecurityToken token)
        {
            throw new NotSupportedException(GetType().Name + " cannot write tokens.");
        }
    }

    public partial class SamlSecurityTokenHandler
    {
        public override void WriteToken(XmlWriter writer, SecurityToken token)
        {
            var saml = token as SamlSecurityToken;
            if (saml == null)
                throw new ArgumentException("The token is not a SAML token.", nameof(token));
            if (saml.Assertion.SourceData == null)
                throw new SecurityTokenException("Only an assertion that was read can be written: it cannot be signed here.");
            saml.Assertion.SourceData.WriteTo(writer);
        }
    }

    public partial class SecurityTokenHandlerCollection
    {
        /// <summary>The handlers for the token types this stand-in reads: SAML 1.1 assertions.</summary>
        public static SecurityTokenHandlerCollection CreateDefaultSecurityTokenHandlerCollection()
        {
            return new SecurityTokenHandlerCollection { new SamlSecurityTokenHandler() };
        }

        public bool CanReadToken(XmlReader reader)
        {
            foreach (SecurityTokenHandler handler in this)
                if (handler.CanReadToken(reader))
                    return true;
            return false;
        }

        /// <summary>The handler for the token's type, or null.</summary>
        public SecurityTokenHandler this[SecurityToken token]
        {
            get
            {
                foreach (SecurityTokenHandler handler in this)
                    if (handler.CanValidateToken(token))
                        return handler;
                return null;
            }
        }
    }
}
