/*
 * Contract for objects saved as XML: write to and read from an element, then resolve Guid
 * references through a shared dictionary. It also saves or loads a detached file together with
 * extra objects.
 */
using System.Collections.Generic;
using System.Xml;

namespace PwdiProject {
	public interface IXmlSerializable {
		string GetXmlFileName ();
		void ToXmlElement (XmlElement element);
		void FromXmlElement (XmlElement element);
		void InitReferences (Dictionary<global::System.Guid, NamedObject> objects);
		bool ToDetachedXml<T> (string fileName, List<T> extraObjects) where T : NamedObjectSerialisable;
		bool FromDetachedXml<T> (string fileName, List<T> extraObjects) where T : NamedObjectSerialisable, new();
	}
}
