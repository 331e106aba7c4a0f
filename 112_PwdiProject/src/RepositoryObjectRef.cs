/*
 * Records where an object lives in a repository and supplies the XML and package helpers that
 * model serialization rests on. RepositoryObjectRef writes its repository, path and Ids as
 * attributes, reads them back with defaults for missing ones, and derives a file name by
 * repository type. SerialisationUtils writes objects either inline or as refId references, and
 * wraps each collection in an element whose name ends in an underscore. It stores XML documents as
 * parts of a System.IO.Packaging package, and its readers and InitReferences rebuild the objects.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.IO;
using System.IO.Packaging;
using System.Linq;
using System.ComponentModel.DataAnnotations;

namespace PwdiProject
{
    public class RepositoryObjectRef : NamedObjectSerialisable
    {
        public virtual Repository Repository { get; set; }
        public virtual string RepositoryPath { get; set; }
        public virtual string RepositoryId { get; set; }
        public virtual string OriginalName { get; set; }
        public virtual bool MetaDataSource { get; set; }
        public virtual string ParentRepositoryId { get; set; }
        public virtual string ActualVersionRepositoryId { get; set; }

        public override void ToXmlElement(XmlElement element)
        {
            // Repository must be set before writing, because its ToString is called unguarded; the
            // value is read back through Repository's string constructor.
            element.SetAttribute("Repository", Repository.ToString());
            element.SetAttribute("RepositoryPath", RepositoryPath);
            element.SetAttribute("RepositoryID", RepositoryId);
            element.SetAttribute("OriginalName", OriginalName);
            element.SetAttribute("MetaDataSource", MetaDataSource.ToNumString());
            element.SetAttribute("ParentRepositoryId", ParentRepositoryId);
            element.SetAttribute("ActualVersionRepositoryId", ActualVersionRepositoryId);
        }

        public override void FromXmlElement(XmlElement element)
        {
            // Missing attributes are handled two ways: RepositoryPath and RepositoryID fall back
            // to an empty string, while Repository, MetaDataSource, OriginalName and the two extra
            // Ids keep the object's current values.
            XmlAttribute attr = element.Attributes["Repository"];
            if(attr != null)
            {
                Repository = new Repository(attr.Value);
            }
            XmlAttribute aRepositoryPath = element.Attributes["RepositoryPath"];
            RepositoryPath = aRepositoryPath != null ? aRepositoryPath.Value : "";
            XmlAttribute aId = element.Attributes["RepositoryID"];
            RepositoryId = aId != null ? aId.Value : "";

            XmlAttribute aMetaDataSource = element.Attributes["MetaDataSource"];
            if (aMetaDataSource != null)
            {
                MetaDataSource = SerialisationUtils.ToNumBool(aMetaDataSource.Value);
            }
            XmlAttribute aOriginalFileName = element.Attributes["OriginalName"];
            if (aOriginalFileName != null)
            {
                OriginalName = aOriginalFileName.Value;
            }
            XmlAttribute aParentRepositoryId = element.Attributes["ParentRepositoryId"];
            if (aParentRepositoryId != null)
            {
                ParentRepositoryId = aParentRepositoryId.Value;
            }
            XmlAttribute aVersionRepositoryId = element.Attributes["ActualVersionRepositoryId"];
            if (aVersionRepositoryId != null)
            {
                ActualVersionRepositoryId = aVersionRepositoryId.Value;
            } 
        }

        /// <summary>
        /// Takes the text after the last backslash and stops before the first question mark. For
        /// example, a\b\c.dwg?v=2 gives startIndex 4 and length 9 - 4 = 5, so the result is c.dwg.
        /// With no backslash the start is 0, and with no question mark the rest of the string is
        /// kept.
        /// </summary>
        private static string GetFileName(string pwMoniker)
        {
            int startIndex = pwMoniker.LastIndexOf("\\") + 1;
            int length = pwMoniker.IndexOf("?") < 0 ? pwMoniker.Length - startIndex : pwMoniker.IndexOf("?") - startIndex;

            return pwMoniker.Substring(startIndex, length);
        }

        /// <summary>
        /// Computed on each read and not serialized: it comes from RepositoryId for Local, from
        /// RepositoryPath for PW and ProjectShare, and is empty otherwise. Repository must not be
        /// null.
        /// </summary>
        [Display(ResourceType = typeof(LocalizedString), Name = "FileName", Order = 20)]
        public string FileName
        {
            get
            {
                if(Repository.RepositoryType == RepositoryType.Local)
                {
                    return Path.GetFileName(RepositoryId);
                }
                else
                {
                    if(Repository.RepositoryType == RepositoryType.PW)
                    {
                        return GetFileName(RepositoryPath);
                    }
                    else
                    {
                        if(Repository.RepositoryType == RepositoryType.ProjectShare)
                        {
                            return GetFileName(RepositoryPath);
                        }
                        else
                        {
                            return "";
                        }
                    }
                }
            }
        }
    }
    internal static class SerialisationUtils
    {
        /// <summary>
        /// Holds a referenced object's Id in Guid N format, 32 hex digits without hyphens, which
        /// Guid.Parse reads back.
        /// </summary>
        private const string attr_refid = "refId";
        private const string DummyHttpPrefix = "http://srv";
        /// <summary>
        /// Prepends a fixed http prefix so Uri can parse and normalise the relative URL, then
        /// removes that prefix from the result.
        /// </summary>
        internal static string EncodeURL(this string relativeUrl)
        {
            return new Uri(DummyHttpPrefix + relativeUrl).ToString().Replace(DummyHttpPrefix, "");
        }

        private const long BUFFER_SIZE = 4096;

        /// <summary>
        /// Ends the wrapper element's name around a collection, so items named Location sit under
        /// Location_.
        /// </summary>
        private const string mult_siffix = "_";

        /// <summary>
        /// The root element is named after the object's runtime type, the name LoadObject and
        /// GetObject look for. The part is named filename when one is given, otherwise
        /// GetXmlFileName.
        /// </summary>
        internal static void AddObject(this Package zip, string folderName, IXmlSerializable no, string filename = null)
        {
            XmlDocument doc = new XmlDocument();
            XmlElement root = doc.CreateNode(XmlNodeType.Element, no.GetType().Name, null) as XmlElement;
            doc.AppendChild(root);
            no.ToXmlElement(root);

            using (MemoryStream ms = new MemoryStream())
            {
                doc.Save(ms);
                // Save leaves the stream at its end; rewinding lets AddStream copy from the first
                // byte.
                ms.Seek(0, SeekOrigin.Begin);
                zip.AddStream(folderName, ms, filename == null ? no.GetXmlFileName() : filename);
            }
        }

        /// <summary>
        /// Puts all items into one part: the root is xmlName_ and each item is a child named
        /// xmlName, the layout the Stream overload of GetObjects expects. With folderName Zones and
        /// no xmlName, the root is Zones_ and the part is Zones.xml in folder Zones.
        /// </summary>
        internal static void AddCollectionAsSingleStream(this Package zip, string folderName, 
            IEnumerable<IXmlSerializable> items, string xmlName = null)
        {
            if(xmlName == null)
            {
                xmlName = folderName;
            }
            XmlDocument doc = new XmlDocument();
            XmlElement root = doc.CreateNode(XmlNodeType.Element, xmlName + mult_siffix, null) as XmlElement;
            doc.AppendChild(root);
            root.AppendCollection(items, xmlName);
            using (MemoryStream ms = new MemoryStream())
            {
                doc.Save(ms);
                ms.Seek(0, SeekOrigin.Begin);
                zip.AddStream(folderName, ms, xmlName + ".xml");
            }
        }

        /// <summary>
        /// Writes each item as its own part through AddObject; items that produce the same file
        /// name overwrite one another, and the last one written remains.
        /// </summary>
        internal static void AddCollection(this Package zip, string folderName, 
            IEnumerable<IXmlSerializable> items)
        {
            foreach (IXmlSerializable item in items)
            {
                zip.AddObject(folderName, item);
            }
        }

        /// <summary>
        /// Part names are made usable first: # and every character Path.GetInvalidFileNameChars
        /// lists become underscores, so A#1.xml is stored as A_1.xml.
        /// </summary>
        internal static void AddStream(this Package zip, string path, Stream fileStream, string fileName)
        {
            //replacing symbols not allowed for file name
            fileName = fileName.Replace("#", "_");

            fileName = Path.GetInvalidFileNameChars()
                .Aggregate(fileName, (sourceName, chr) => sourceName.Replace(chr, '_'));

            Uri partUriDocument = PackUriHelper.CreatePartUri(new Uri(@".\" + Path.Combine(path, fileName), UriKind.Relative));

            //if exist, delete part!!! and fill next with new stream
            if (zip.PartExists(partUriDocument))
            {
                // CreatePart throws when a part with this URI already exists, so removing the old
                // part lets the new stream replace its content.
                zip.DeletePart(partUriDocument);
            }

            using (Stream partStream = zip.CreatePart(partUriDocument, "", CompressionOption.Normal).GetStream())
            {
                CopyStream(fileStream, partStream);
            }
        }

        /// <summary>
        /// Copies in chunks of at most BUFFER_SIZE bytes, with a smaller buffer when the whole
        /// input is shorter. An empty input gives a zero-length buffer, so the first Read returns 0
        /// and nothing is written.
        /// </summary>
        private static void CopyStream(Stream inputStream, Stream outputStream)
        {
            int bufferSize = inputStream.Length < BUFFER_SIZE ? (int)inputStream.Length : (int)BUFFER_SIZE;
            byte[] buffer = new byte[bufferSize];
            int bytesRead = 0;
            long bytesWritten = 0;
            while ((bytesRead = inputStream.Read(buffer, 0, buffer.Length)) != 0)
            {
                outputStream.Write(buffer, 0, bytesRead);
                bytesWritten += bufferSize;
            }
        }


        /// <summary>
        /// Writes a wrapper xmlName_ with one child per item that carries only the refId, so the
        /// objects themselves must be saved elsewhere. The wrapper is written even for an empty
        /// sequence.
        /// </summary>
        internal static void AppendCollectionAsRefs(this XmlElement element, IEnumerable<NamedObjectSerialisable> items, string xmlName)
        {
            XmlDocument doc = element.OwnerDocument;

            XmlElement collectionNode = doc.CreateElement(xmlName + mult_siffix);
            element.AppendChild(collectionNode);

            foreach (NamedObjectSerialisable item in items)
            {
                XmlElement itemNode = doc.CreateElement(xmlName);
                itemNode.SetAttribute(attr_refid, item.Id.ToString("N"));
                collectionNode.AppendChild(itemNode);
            }
        }

        internal static void AppendCollectionIntoRoot(this XmlElement element, IEnumerable<IXmlSerializable> items, string xmlName)
        {
            XmlDocument doc = element.OwnerDocument;
            XmlElement collectionNode = doc.CreateElement(xmlName + mult_siffix);
            element.AppendChild(collectionNode);
            foreach (IXmlSerializable child in items)
            {
                XmlElement itemNode = doc.CreateElement(xmlName);
                child.ToXmlElement(itemNode);
                collectionNode.AppendChild(itemNode);
            }
        }

        /// <summary>
        /// Appends items straight under element with no wrapper, so element itself must act as the
        /// collection node, as the root does in AddCollectionAsSingleStream.
        /// </summary>
        internal static void AppendCollection(this XmlElement element, IEnumerable<IXmlSerializable> items, string xmlName)
        {
            XmlDocument doc = element.OwnerDocument;
            foreach (IXmlSerializable item in items)
            {
                XmlElement itemNode = doc.CreateElement(xmlName);
                item.ToXmlElement(itemNode);
                element.AppendChild(itemNode);
            }
        }

        /// <summary>
        /// Looks for a direct child named xmlName_ and builds one new T per child element; a
        /// missing wrapper yields an empty list rather than null.
        /// </summary>
        internal static List<T> GetObjects<T>(this XmlElement element, string xmlName) where T : IXmlSerializable, new()
        {
            List<T> list = new List<T>();
            XmlNode collectionNode = element.SelectSingleNode(xmlName + mult_siffix);
            if (collectionNode != null)
            {
                foreach (XmlElement objElement in collectionNode.ChildNodes)
                {
                    T newObj = new T();
                    newObj.FromXmlElement(objElement);
                    list.Add(newObj);
                }
            }
            return list;
        }

        internal static List<T> GetObjects<T>(this Stream stream, string xmlName) where T : IXmlSerializable, new()
        {
            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;
            doc.Load(stream);

            List<T> list = new List<T>();
            // Here the wrapper must be the document's root element, as AddCollectionAsSingleStream
            // writes it.
            XmlNode collectionNode = doc.SelectSingleNode(xmlName + mult_siffix);
            if (collectionNode != null)
            {
                foreach (XmlElement objElement in collectionNode.ChildNodes)
                {
                    T newObj = new T();
                    newObj.FromXmlElement(objElement);
                    list.Add(newObj);
                }
            }
            return list;
        }

        
        internal static void AppendObject(this XmlElement element, IXmlSerializable item, string xmlName)
        {
            XmlElement refNode = element.OwnerDocument.CreateElement(xmlName);
            element.AppendChild(refNode);
            item.ToXmlElement(refNode);
        }

        internal static void AppendObjectAsRef(this XmlElement element, NamedObjectSerialisable item, string xmlName)
        {
            XmlElement refNode = element.OwnerDocument.CreateElement(xmlName);
            element.AppendChild(refNode);
            refNode.SetAttribute(attr_refid, item.Id.ToString("N"));
        }

        /// <summary>
        /// Fills an existing object in place; if the root is not named after its runtime type, the
        /// object is left untouched.
        /// </summary>
        internal static void LoadObject<T>(this Stream s, T obj) where T: IXmlSerializable, new()
        {

            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;
            doc.Load(s);
            XmlElement root = doc.SelectSingleNode(obj.GetType().Name) as XmlElement;
            if(root != null)
            {
                obj.FromXmlElement(root);
            }
        }

        /// <summary>
        /// Like LoadObject but creates the object; when the root name does not match, a
        /// default-constructed T comes back instead of null.
        /// </summary>
        internal static T GetObject<T>(this Stream s) where T : IXmlSerializable, new()
        {
            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;
            doc.Load(s);
            T obj = new T();
            XmlElement root = doc.SelectSingleNode(obj.GetType().Name) as XmlElement;
            if (root != null)
            {
                obj.FromXmlElement(root);
            }
            return obj;
        }

        internal static T GetObject<T>(this XmlElement element, string xmlName) where T : NamedObjectSerialisable, new()
        {
            XmlElement refNode = element.SelectSingleNode(xmlName) as XmlElement;
            if(refNode == null)
            {
                return null;
            }
            else
            {
                T obj = new T();
                obj.FromXmlElement(refNode);
                return obj;
            }
        }

        /// <summary>
        /// Each result is a new T with only Id set, parsed from refId; everything else keeps its
        /// default until InitReferences substitutes the loaded object.
        /// </summary>
        internal static List<T> GetObjectRefs<T>(this XmlElement element, string xmlName) where T : NamedObjectSerialisable, new()
        {
            List<T> list = new List<T>();
            XmlNode collectionNode = element.SelectSingleNode(xmlName + mult_siffix);
            if (collectionNode != null)
            {
                foreach (XmlElement objElement in collectionNode.ChildNodes)
                {
                    list.Add(new T{ Id = Guid.Parse(objElement.Attributes[attr_refid].Value) });
                }
            }
            return list;
        }

        internal static T GetObjectRef<T>(this XmlElement element, string xmlName) where T : NamedObjectSerialisable, new()
        {
            XmlElement refNode = element.SelectSingleNode(xmlName) as XmlElement;
            if (refNode == null)
            {
                return null;
            }
            else
            {
                return new T { Id = Guid.Parse(refNode.Attributes[attr_refid].Value) };
            }
        }

        /// <summary>
        /// Maps each Id-only object to the one stored under its Id, keeping input order. A missing
        /// Id throws KeyNotFoundException and a wrong type throws InvalidCastException.
        /// </summary>
        internal static List<T> InitReferences<T>(this IEnumerable<T> items, Dictionary<Guid, NamedObject> objects)
            where T : NamedObjectSerialisable
        {
            return items.Select(itm => (T)objects[itm.Id]).ToList();
        }

        internal static string ToNumString(this bool value)
        {
            return value ? "1" : "0";
        }

        /// <summary>
        /// Only the exact string 1 is true; 0, an empty string and text such as true all read as
        /// false.
        /// </summary>
        internal static bool ToNumBool(this string str)
        {
            return str == "1";
        }
    }

}
