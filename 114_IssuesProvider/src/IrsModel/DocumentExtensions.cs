/*
 * Converts between LINQ to XML and DOM documents by streaming one through a reader into the other;
 * FormDefinition uses ToXmlDocument to expose its parsed definition.
 */
using System.Xml;
using System.Xml.Linq;

namespace IssuesProvider.IrsModel
{
    public static class DocumentExtensions
    {
        public static XmlDocument ToXmlDocument(this XDocument xDocument)
        {
           
            var xmlDocument = new XmlDocument();
            using (var xmlReader = xDocument.CreateReader())
            {
                xmlDocument.Load(xmlReader);
            }
            return xmlDocument;
        }

        public static XDocument ToXDocument(this XmlDocument xmlDocument)
        {
            using (var nodeReader = new XmlNodeReader(xmlDocument))
            {
                // Moves the reader to the root element so XDocument.Load starts at the content.
                nodeReader.MoveToContent();
                return XDocument.Load(nodeReader);
            }
        }
    }
}
