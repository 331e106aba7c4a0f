/*
 * Extension helpers that turn IXmlSerializable objects into XML, store them as parts of a
 * System.IO.Packaging Package, and read them back. Objects are written either inline, as elements
 * holding their own data, or as references, as elements carrying only a refId Guid. Collections
 * get a wrapper element whose name ends in an underscore. Reading references produces id-only
 * stubs, which InitReferences later swaps for the real objects from a Guid-keyed dictionary.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Packaging;
using System.Xml;
using System.Linq;


namespace PwdiProject {
	internal static class SerialisationUtils {
		private const long BUFFER_SIZE = 4096;
		private const string attr_refid = "refId";
		private const string mult_siffix = "_";
		private const string DummyHttpPrefix = "http://srv";
		internal static string EncodeURL (this string relativeUrl) {
			var uri = new Uri (DummyHttpPrefix + relativeUrl);
			return uri.AbsoluteUri.Replace (DummyHttpPrefix, "");
		}
		internal static void AddObject (this Package zip, string folderName, IXmlSerializable no, string filename = null) {
			var xmlDoc = new XmlDocument ();
			// The root element takes the runtime type name, which LoadObject and GetObject later
			// look up.
			var rootNode = xmlDoc.CreateNode (XmlNodeType.Element, no.GetType ().Name, null) as XmlElement;
			xmlDoc.AppendChild (rootNode);
			no.ToXmlElement (rootNode);
			using (var memStr = new MemoryStream ()) {
				xmlDoc.Save (memStr);
				// Save leaves the position at the end; without this rewind, the copy into the part
				// would read nothing.
				memStr.Seek (0, SeekOrigin.Begin);
				zip.AddStream (folderName, memStr, filename == null ? no.GetXmlFileName () : filename);
			}
		}
		/// <summary>
		/// Example: folder "Zones" with no xmlName gives root "Zones_", one "Zones" child per item,
		/// stored as "Zones.xml". GetObjects on that stream with "Zones" reads it back.
		/// </summary>
		internal static void AddCollectionAsSingleStream (this Package zip, string folderName, IEnumerable<IXmlSerializable> items, string xmlName = null) {
			if (xmlName == null)
				xmlName = folderName;
			var xmlDoc = new XmlDocument ();
			var rootNode = xmlDoc.CreateNode (XmlNodeType.Element, xmlName + mult_siffix, null) as XmlElement;
			xmlDoc.AppendChild (rootNode);
			rootNode.AppendCollection (items, xmlName);
			using (var memStr = new MemoryStream ()) {
				xmlDoc.Save (memStr);
				memStr.Seek (0, SeekOrigin.Begin);
				zip.AddStream (folderName, memStr, xmlName + ".xml");
			}
		}
		internal static void AddCollection (this Package zip, string folderName, IEnumerable<IXmlSerializable> items) {
			foreach (IXmlSerializable item in items)
				zip.AddObject (folderName, item);
		}
		internal static void AddStream (this Package zip, string path, Stream fileStream, string fileName) {
			// '#' is replaced because it would start a URI fragment, which a part URI cannot
			// carry.
			var fullPath = ".\\" + Path.Combine (path, fileName.Replace ("#", "_"));
			var partUri = PackUriHelper.CreatePartUri (new Uri (fullPath, UriKind.Relative));
			// An existing part with the same URI is deleted first, so adding an object again
			// overwrites it.
			if (zip.PartExists (partUri))
				zip.DeletePart (partUri);
			var packagePart = zip.CreatePart (partUri, "", CompressionOption.Normal);
			using (var dest = packagePart.GetStream ()) {
				CopyStream (fileStream, dest);
			}
		}
		private static void CopyStream (Stream inputStream, Stream outputStream) {
			// The buffer is at most 4096 bytes and smaller for short inputs. An empty input gives
			// a zero-length buffer, so the loop ends on the first Read.
			var readLength = inputStream.Length < BUFFER_SIZE ? inputStream.Length : BUFFER_SIZE;
			var buffer = new byte[readLength];
			int bytesRead = 0;
			long totalRead = 0;
			while ((bytesRead = inputStream.Read (buffer, 0, buffer.Length)) != 0) {
				outputStream.Write (buffer, 0, bytesRead);
				totalRead += readLength;
			}
		}
		internal static void AppendCollectionAsRefs (this XmlElement element, IEnumerable<NamedObjectSerialisable> items, string xmlName) {
			var doc = element.OwnerDocument;
			// Each child holds only the Guid in refId, in "N" form (32 hex digits, no hyphens);
			// GetObjectRefs reads this layout back.
			var collectionNode = doc.CreateElement (xmlName + mult_siffix);
			element.AppendChild (collectionNode);
			foreach (NamedObjectSerialisable item in items) {
				var itemNode = doc.CreateElement (xmlName);
				itemNode.SetAttribute (attr_refid, item.Id.ToString ("N"));
				collectionNode.AppendChild (itemNode);
			}
		}
		/// <summary>
		/// Uses the same wrapper as AppendCollectionAsRefs, but each child carries the item's full
		/// data. AppendCollection below writes the children with no wrapper.
		/// </summary>
		internal static void AppendCollectionIntoRoot (this XmlElement element, IEnumerable<IXmlSerializable> items, string xmlName) {
			var doc = element.OwnerDocument;
			var collectionNode = doc.CreateElement (xmlName + mult_siffix);
			element.AppendChild (collectionNode);
			foreach (IXmlSerializable item in items) {
				var itemNode = doc.CreateElement (xmlName);
				item.ToXmlElement (itemNode);
				collectionNode.AppendChild (itemNode);
			}
		}
		internal static void AppendCollection (this XmlElement element, IEnumerable<IXmlSerializable> items, string xmlName) {
			var doc = element.OwnerDocument;
			foreach (IXmlSerializable item in items) {
				var itemNode = doc.CreateElement (xmlName);
				item.ToXmlElement (itemNode);
				element.AppendChild (itemNode);
			}
		}
		internal static List<T> GetObjects<T> (this XmlElement element, string xmlName) where T : IXmlSerializable, new() {
			var list = new List<T> ();
			// Reads the wrapper written by AppendCollectionIntoRoot; a missing wrapper yields an
			// empty list, not null.
			var collectionNode = element.SelectSingleNode (xmlName + mult_siffix);
			if (collectionNode != null)
				foreach (XmlElement xeItem in collectionNode.ChildNodes) {
					T item = new T ();
					item.FromXmlElement (xeItem);
					list.Add (item);
				}
			return list;
		}
		internal static List<T> GetObjects<T> (this Stream stream, string xmlName) where T : IXmlSerializable, new() {
            var xmlDoc = new XmlDocument();
            xmlDoc.Load(stream);
			var list = new List<T> ();
			var collectionNode = xmlDoc.SelectSingleNode (xmlName + mult_siffix);
			if (collectionNode != null)
				foreach (XmlElement xeItem in collectionNode.ChildNodes) {
					T item = new T ();
					item.FromXmlElement (xeItem);
					list.Add (item);
				}
			return list;
		}
		internal static void AppendObject (this XmlElement element, IXmlSerializable item, string xmlName) {
			var doc = element.OwnerDocument;
			var itemNode = doc.CreateElement (xmlName);
			element.AppendChild (itemNode);
			item.ToXmlElement (itemNode);
		}
		internal static void AppendObjectAsRef (this XmlElement element, NamedObjectSerialisable item, string xmlName) {
			var doc = element.OwnerDocument;
			var itemNode = doc.CreateElement (xmlName);
			element.AppendChild (itemNode);
			itemNode.SetAttribute (attr_refid, item.Id.ToString ("N"));
		}
		internal static void LoadObject<T> (this Stream s, T obj) where T : IXmlSerializable, new() {
			var xmlDoc = new XmlDocument ();
			xmlDoc.Load (s);
			// If the root name differs from obj's runtime type name, obj is left unchanged.
			var node = xmlDoc.SelectSingleNode (obj.GetType ().Name) as XmlElement;
			if (node != null)
				obj.FromXmlElement (node);
		}
		internal static T GetObject<T> (this Stream s) where T : IXmlSerializable, new() {
			var xmlDoc = new XmlDocument ();
			xmlDoc.Load (s);
			T obj = new T ();
			var node = xmlDoc.SelectSingleNode (obj.GetType ().Name) as XmlElement;
			if (node != null)
				obj.FromXmlElement (node);
			return obj;
		}
		/// <summary>
		/// Returns null when the child element is absent, whereas the stream overload returns a new
		/// object even when the root does not match.
		/// </summary>
		internal static T GetObject<T> (this XmlElement element, string xmlName) where T : NamedObjectSerialisable, new() {
			var node = element.SelectSingleNode (xmlName) as XmlElement;
			if (node == null)
				return null;
			T obj = new T ();
			obj.FromXmlElement (node);
			return obj;
		}
		/// <summary>
		/// Gives stubs with only Id set; they must go through InitReferences before use.
		/// </summary>
		internal static List<T> GetObjectRefs<T> (this XmlElement element, string xmlName) where T : NamedObjectSerialisable, new() {
			var list = new List<T> ();
			var collectionNode = element.SelectSingleNode (xmlName + mult_siffix);
			if (collectionNode != null)
				foreach (XmlElement item in collectionNode.ChildNodes)
					list.Add (new T { Id = Guid.Parse (item.Attributes[attr_refid].Value) });
			return list;
		}
		internal static T GetObjectRef<T> (this XmlElement element, string xmlName) where T : NamedObjectSerialisable, new() {
			var node = element.SelectSingleNode (xmlName) as XmlElement;
			if (node == null)
				return null;
			return new T { Id = Guid.Parse (node.Attributes[attr_refid].Value) };
		}
		internal static List<T> InitReferences<T> (this IEnumerable<T> items, Dictionary<Guid, NamedObject> objects) where T : NamedObjectSerialisable {
			// Looks up each id with the dictionary indexer, so an unknown id throws
			// KeyNotFoundException; item order is kept.
			return items.Select (itm => (T)objects[itm.Id]).ToList ();
		}
		internal static string ToNumString (this bool value) {
			return value ? "1" : "0";
		}
		/// <summary>
		/// Only exactly "1" gives true; "0", any other text and null give false.
		/// </summary>
		internal static bool ToNumBool (this string str) {
			return str == "1";
		}

	}
}
