/*
 * A component that belongs to a System and has an optional ComponentType. The type is saved in XML
 * as a Guid reference. After loading, that reference is resolved to the shared instance.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Xml;

namespace PwdiProject {
	public class Component : NamedWithAttachments {
		public ComponentType Type { get; set; }

		[Browsable (false)]
		public System ParentSystem { get; internal set; }

		public Component () {
			Attachments = new List<Attachment> ();
		}

		public override void ToXmlElement (XmlElement element) {
			base.ToXmlElement (element);
			if (Type != null)
				element.AppendObjectAsRef (Type, "Type");
		}

		public override void FromXmlElement (XmlElement element) {
			base.FromXmlElement (element);
			Type = element.GetObjectRef<ComponentType> ("Type");

		}

		public override void InitReferences (Dictionary<Guid, NamedObject> objects) {
			base.InitReferences (objects);
			if (Type != null) {
				NamedObject obj;
				// If the id is missing, or maps to an object that is not a ComponentType, Type
				// becomes null instead of keeping the id-only stub.
				objects.TryGetValue (Type.Id, out obj);
				Type = obj as ComponentType;
			}
		}
	}
}
