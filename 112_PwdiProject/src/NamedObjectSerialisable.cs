/*
 * NamedObject gives every object a Guid, a name and a description. NamedObjectSerialisable adds
 * virtual XML write and read steps, which subclasses extend by calling base first. Loading happens
 * in two phases: FromXmlElement reads attributes and raw references, and InitReferences later
 * resolves the references against a dictionary keyed by Guid. ToDetachedXml and FromDetachedXml
 * save or load one object, plus optional extra objects, as a standalone file.
 */
using System;
using System.Collections.Generic;
using System.Xml;

namespace PwdiProject
{
    public class NamedObject
    {
        /// <summary>
        /// Each new object gets a fresh Guid; FromXmlElement overwrites it with the saved one, so
        /// identity survives a save and load.
        /// </summary>
        [global::System.ComponentModel.Browsable(false)]
        public Guid Id = Guid.NewGuid();

        [global::System.ComponentModel.DataAnnotations.Display(ResourceType = typeof(LocalizedString), Name = "Name")]
        public string Name { get; set; }

        [global::System.ComponentModel.DataAnnotations.Display(ResourceType = typeof(LocalizedString), Name = "Description")]
        public string Description { get; set; }
        public override string ToString() { return Name; }
    }

    public class NamedObjectSerialisable : NamedObject, IXmlSerializable
    {
        /// <summary>
        /// Name is cut to its first 100 characters, then the Id in "N" form (32 hex digits, no
        /// hyphens) and ".xml" are added. Two objects with the same name therefore still get
        /// different file names. Name must not be null.
        /// </summary>
        public string GetXmlFileName() { return (Name.Length <= 100 ? Name : Name.Substring(0, 100)) + Id.ToString("N") + ".xml"; }

        #region IXmlSerialisable interface
        public virtual void ToXmlElement(XmlElement element)
        {
            element.SetAttribute("Name", Name);
            element.SetAttribute("Description", Description ?? "");
            element.SetAttribute("Id", Id.ToString());
        }

        /// <summary>
        /// A missing Name or Description becomes an empty string, but Id is required: a missing
        /// attribute throws, and so does text that Guid.Parse rejects.
        /// </summary>
        public virtual void FromXmlElement(XmlElement element)
        {
            XmlAttribute attr = element.Attributes["Name"];
            Name = attr == null ? "" : attr.Value;
            attr = element.Attributes["Description"];
            Description = attr == null ? "" : attr.Value;
            Id = Guid.Parse(element.Attributes["Id"].Value);
        }

        /// <summary>
        /// Does nothing at this level; subclasses override it to replace references with objects
        /// from the dictionary.
        /// </summary>
        public virtual void InitReferences(Dictionary<Guid, NamedObject> objects)
        {
        }

        /// <summary>
        /// The root element is named after the runtime type. Each extra object gets its own
        /// ExtraObject element under a single ExtraObjects element, which is left out when the list
        /// is null or empty. Any exception, including a failed save, makes the method return false.
        /// </summary>
        public bool ToDetachedXml<T>(string fileName, List<T> extraObjects) where T : NamedObjectSerialisable
        {
            try
            {
                var doc = new XmlDocument();
                var root = doc.CreateNode(XmlNodeType.Element, GetType().Name, null) as XmlElement;
                doc.AppendChild(root);
                ToXmlElement(root);
                if (extraObjects != null && extraObjects.Count > 0)
                {
                    var extraObjectsRoot = doc.CreateNode(XmlNodeType.Element, "ExtraObjects", null) as XmlElement;
                    root.AppendChild(extraObjectsRoot);
                    foreach (var obj in extraObjects)
                    {
                        var ele = doc.CreateNode(XmlNodeType.Element, "ExtraObject", null) as XmlElement;
                        extraObjectsRoot.AppendChild(ele);
                        obj.ToXmlElement(ele);
                    }
                }
                doc.Save(fileName);
            }
            catch
            {
                return false;
            }
            return true;
        }
        /// <summary>
        /// Reads this object from the root element. If a list is given, it then creates one T per
        /// child of the first ExtraObjects element found below the root and appends it. Any
        /// exception returns false, but fields already read and entries already appended are kept.
        /// </summary>
        public bool FromDetachedXml<T>(string fileName, List<T> extraObjects) where T : NamedObjectSerialisable, new()
        {
            try
            {
                var doc = new XmlDocument();
                doc.Load(fileName);
                FromXmlElement(doc.DocumentElement);
                if (extraObjects != null)
                {
                    var extraNode = doc.DocumentElement.SelectSingleNode(".//ExtraObjects");
                    if (extraNode != null)
                        foreach (XmlElement ele in extraNode)
                        {
                            T t = new T();
                            t.FromXmlElement(ele);
                            extraObjects.Add(t);
                        }
                }
            }
            catch
            {
                return false;
            }

            return true;
        }
        #endregion

    }
}
