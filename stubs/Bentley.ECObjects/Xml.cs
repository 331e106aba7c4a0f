// Stand-in for the schema reader of the maker's Bentley.ECObjects library (not served): reads a schema file
// (<ECSchema schemaName= version=> with <ECClass>/<ECRelationshipClass typeName=>, <BaseClass>, <ECProperty> and
// <ECArrayProperty propertyName= typeName= [isStruct="True"]>, a relationship's <Source> and <Target> with their <Class class=>, and
// <ECCustomAttributes> whose elements are custom attribute instances holding one element per value, an array value as
// repeated elements or under a name ending in "Array", a struct value as an element holding elements).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;

namespace Bentley.ECObjects.XML
{
    public class ECSchemaXmlStreamReader
    {
        private readonly Stream m_stream;

        public ECSchemaXmlStreamReader(Stream stream)
        {
            m_stream = stream;
        }

        public IECSchema Deserialize()
        {
            XmlDocument document = new XmlDocument();
            document.Load(m_stream);
            XmlElement root = document.DocumentElement;
            string[] version = (root.GetAttribute("version") ?? "1.0").Split('.');
            ECSchema schema = new ECSchema(root.GetAttribute("schemaName"), int.Parse(version[0], CultureInfo.InvariantCulture),
                version.Length > 1 ? int.Parse(version[1], CultureInfo.InvariantCulture) : 0);
            Dictionary<ECClass, string> bases = new Dictionary<ECClass, string>();
            List<KeyValuePair<IECRelationshipConstraint, string>> constraints = new List<KeyValuePair<IECRelationshipConstraint, string>>();
            foreach (XmlElement classElement in root.ChildNodes.OfType())
            {
                ECClass ecClass = classElement.LocalName == "ECRelationshipClass" ? new ECRelationshipClass(classElement.GetAttribute("typeName")) : new ECClass(classElement.GetAttribute("typeName"));
                foreach (XmlElement child in classElement.ChildNodes.OfType())
                {
                    if (child.LocalName == "BaseClass")
                        bases[ecClass] = child.InnerText.Trim();
                    else if ((child.LocalName == "Source" || child.LocalName == "Target") && ecClass is ECRelationshipClass)
                    {
                        IECRelationshipConstraint constraint = child.LocalName == "Source" ? ((ECRelationshipClass)ecClass).Source : ((ECRelationshipClass)ecClass).Target;
                        foreach (IECInstance attribute in ReadCustomAttributes(child))
                            constraint.SetCustomAttribute(attribute);
                        foreach (XmlElement constraintClass in child.ChildNodes.OfType())
                        {
                            if (constraintClass.LocalName == "Class")
                                constraints.Add(new KeyValuePair<IECRelationshipConstraint, string>(constraint, constraintClass.GetAttribute("class")));
                        }
                    }
                    else if (child.LocalName == "ECProperty" || child.LocalName == "ECArrayProperty")
                    {
                        IECType type = child.GetAttribute("isStruct") == "True" ? null : ECObjects.GetPrimitiveType(child.GetAttribute("typeName"));
                        ECProperty property = child.LocalName == "ECArrayProperty" ? new ECArrayProperty(child.GetAttribute("propertyName"), type) : new ECProperty(child.GetAttribute("propertyName"), type);
                        ecClass.Add(property);
                        foreach (IECInstance attribute in ReadCustomAttributes(child))
                            property.SetCustomAttribute(attribute);
                    }
                }
                foreach (IECInstance attribute in ReadCustomAttributes(classElement))
                    ecClass.SetCustomAttribute(attribute);
                schema.AddClass(ecClass);
            }
            foreach (KeyValuePair<ECClass, string> entry in bases)
                entry.Key.BaseClass = schema[entry.Value];
            foreach (KeyValuePair<IECRelationshipConstraint, string> entry in constraints)
                entry.Key.ConstraintClasses.Add(schema[entry.Value]);
            return schema;
        }

        /// <summary>The custom attributes under an element: each a class of its own, a property per distinct child name.</summary>
        private static IEnumerable<IECInstance> ReadCustomAttributes(XmlElement element)
        {
            foreach (XmlElement attributes in element.ChildNodes.OfType())
            {
                if (attributes.LocalName != "ECCustomAttributes")
                    continue;
                foreach (XmlElement attribute in attributes.ChildNodes.OfType())
                {
                    ECClass attributeClass = new ECClass(attribute.LocalName);
                    foreach (string name in attribute.ChildNodes.OfType().Select(e => e.LocalName).Distinct())
                    {
                        attributeClass.Add(IsArray(attribute, name) ? new ECArrayProperty(name, ECObjects.StringType)
                            : HasElements(First(attribute, name)) ? new ECStructProperty(name) : new ECProperty(name, ECObjects.StringType));
                    }
                    IECInstance instance = attributeClass.CreateInstance();
                    Fill(name => instance[name], attribute);
                    yield return instance;
                }
            }
        }

        /// <summary>
        /// Sets the values under an element into the members that the function gives by name: an element with elements
        /// below it a struct, a name repeated or ending in "_ARRAY" or "Array" an array, else a text.
        /// </summary>
        private static void Fill(Func<string, IECPropertyValue> member, XmlElement element)
        {
            foreach (XmlElement value in element.ChildNodes.OfType())
            {
                IECPropertyValue target = member(value.LocalName);
                ECArrayValue array = target as ECArrayValue;
                if (array != null)
                    target = HasElements(value) ? array.AddStruct() : array.Add();
                ECStructValue structValue = target as ECStructValue;
                if (structValue == null)
                    target.StringValue = value.InnerText;
                else
                    Fill(name =>
                    {
                        if (!IsArray(value, name) && HasElements(First(value, name)) && !(structValue[name] is ECStructValue))
                            structValue.SetMember(name, new ECStructValue(null));
                        return structValue.Member(name, IsArray(value, name));
                    }, value);
            }
        }

        private static bool IsArray(XmlElement parent, string name) =>
            name.EndsWith("_ARRAY", StringComparison.Ordinal) || name.EndsWith("Array", StringComparison.Ordinal) || parent.ChildNodes.OfType().Count(e => e.LocalName == name) > 1;

        private static bool HasElements(XmlElement element) => element.ChildNodes.OfType().Any();

        private static XmlElement First(XmlElement parent, string name) => parent.ChildNodes.OfType().First(e => e.LocalName == name);

        public void Close()
        {
        }
    }

    internal static class XmlNodeListExtensions
    {
        public static IEnumerable<XmlElement> OfType(this XmlNodeList nodes)
        {
            foreach (XmlNode node in nodes)
            {
                if (node is XmlElement)
                    yield return (XmlElement)node;
            }
        }
    }
}
