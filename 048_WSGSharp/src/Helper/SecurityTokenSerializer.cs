using System.IdentityModel.Tokens;
using System.IO;
using System.Text;
using System.Xml;

namespace WSGSharp.Helper
{
    /// <summary>
    /// Reads and writes security tokens (SAML) as XML.
    /// </summary>
    public static class SecurityTokenSerializer
    {
        private static readonly SecurityTokenHandlerCollection s_handlers =
            SecurityTokenHandlerCollection.CreateDefaultSecurityTokenHandlerCollection();

        public static SecurityToken Deserialize(string tokenXml)
        {
            using (var stringReader = new StringReader(tokenXml))
            using (var xmlReader = XmlReader.Create(stringReader))
            {
                return s_handlers.ReadToken(xmlReader);
            }
        }

        public static string Serialize(SecurityToken token)
        {
            var builder = new StringBuilder();
            using (var xmlWriter = XmlWriter.Create(builder, new XmlWriterSettings { OmitXmlDeclaration = true }))
            {
                s_handlers.WriteToken(xmlWriter, token);
            }

            return builder.ToString();
        }
    }
}
