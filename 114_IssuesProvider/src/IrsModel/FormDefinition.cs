/*
 * Wraps a form definition instance. Its simple accessors use the dictionary indexer, so a missing
 * key throws KeyNotFoundException. The "Definition" entry holds JSON text that is exposed three
 * ways: as a raw string, as an XmlDocument parsed once through the JSON-to-XML reader and cached,
 * and as a DefForm carrying width and height. ResetToInstance swaps the instance and clears that
 * cache.
 */
using System.Runtime.Serialization.Json;
using System.Text;
using System.Web.Script.Serialization;
using System.Xml;
using System.Xml.Linq;

namespace IssuesProvider.IrsModel
{
    public class FormDefinition : BaseInstanceAdapter
    {
        public FormDefinition(Instance instance)
        {
            _instance = instance;
        }
        /// <summary>
        /// A missing key throws KeyNotFoundException; a non-string value gives null.
        /// </summary>
        public string Name
        {
            get
            {
                return _instance.properties["Name"] as string;
            }
        }

        public string ClassName
        {
            get
            {
                return _instance.properties["ClassName"] as string;
            }
        }

        public string Discipline
        {
            get
            {
                return _instance.properties["Discipline"] as string;
            }
        }

        public string Classification
        {
            get
            {
                return _instance.properties["Classification"] as string;
            }
        }

        public string ClassDisplayLabel
        {
            get
            {
                return _instance.properties["ClassDisplayLabel"] as string;
            }
        }

        public string FormId
        {
            get
            {
                return _instance.properties["FormId"] as string;
            }
        }

        /// <summary>
        /// Matches only the exact, case-sensitive text "Approved"; a missing Status key gives
        /// false.
        /// </summary>
        public bool IsApproved
        {
            get
            {
                object oTemp;
                if (_instance.properties.TryGetValue("Status", out oTemp))
                    return oTemp.ToString() == "Approved";
                return false;
            }
        }

        private XmlDocument _definitionXml;
        /// <summary>
        /// Built on the first read by converting the JSON through JsonReaderWriterFactory, then
        /// reused until ResetToInstance clears it. A null DefinitionString makes Encoding.GetBytes
        /// throw.
        /// </summary>
        public XmlDocument DefinitionXml
        {
            get
            {
                if (null == _definitionXml)
                    _definitionXml =
                        XDocument.Load(JsonReaderWriterFactory.CreateJsonReader(
                                   Encoding.UTF8.GetBytes(DefinitionString),
                                   new XmlDictionaryReaderQuotas())).ToXmlDocument();
                return _definitionXml;
            }
        }

        /// <summary>
        /// A missing "Definition" key throws, and a non-string value returns null.
        /// </summary>
        public string DefinitionString
        {
            get
            {
                var oTemp = _instance.properties["Definition"];
                string sDefinition = oTemp as string;
                if (null == sDefinition)
                    return null;
                return sDefinition;
            }
        }

        /// <summary>
        /// Deserialized again on every read. It expects a top-level "Form" object with integer
        /// Width and Height; JSON without "Form" yields null.
        /// </summary>
        public DefForm Form
        {
            get
            {
                var serializer = new JavaScriptSerializer();

                return serializer.Deserialize<DefFormWrapper>(DefinitionString).Form;
            }
        }

        /// <summary>
        /// Clearing _definitionXml is needed, or DefinitionXml would keep returning the parse of
        /// the previous instance.
        /// </summary>
        public void ResetToInstance(Instance newInstance)
        {
            _instance = newInstance;
            _definitionXml = null;
        }
    }
    public class DefForm
    {
        public int Width { get; set; }
        public int Height { get; set; }
    }
    public class DefFormWrapper
    {
        public DefForm Form { get; set; }
    }
}
