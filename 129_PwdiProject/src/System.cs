/*
 * Groups Components under a named Function and links each one back through ParentSystem.
 * Components are saved only as Guid references, so loading takes two phases. FromXmlElement fills
 * the list with id-only stubs, then InitReferences swaps them for the registered instances and
 * restores the back-pointers.
 */
using System.ComponentModel;
using System.Xml;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace PwdiProject {
	/// <summary>
	/// Inside namespace PwdiProject this class hides the System namespace, which is why Guid is
	/// written as global::System.Guid below.
	/// </summary>
	public class System : NamedWithAttachments, IAssetItem {
		[Browsable (false)]
		private List<Component> _components;

		[Browsable (false)]
		public IEnumerable<Component> Components { get { return _components; } }

		[Display (Name = "Function", ResourceType = typeof (LocalizedString))]
		public string Function { get; set; }

		public void Add (Component c) {
			_components.Add (c);
			c.ParentSystem = this;
		}

		/// <summary>
		/// Only drops the component from the list; its ParentSystem still points here.
		/// </summary>
		public void Remove (Component c) {
			_components.Remove (c);
		}

		[Browsable (false)]
		public Asset ParentAsset { get; set; }

		public System () {
			_components = new List<Component> ();
			Attachments = new List<Attachment> ();
		}

		public override void ToXmlElement (XmlElement element) {
			base.ToXmlElement (element);
			if (_components != null) {
				element.AppendCollectionAsRefs (_components, "Component");
			}
			element.SetAttribute ("Function", Function);
		}

		public override void FromXmlElement (XmlElement element) {
			base.FromXmlElement (element);
			Function = element.Attributes["Function"].Value;
			_components = element.GetObjectRefs<Component> ("Component");
		}

		public override void InitReferences (Dictionary<global::System.Guid, NamedObject> objects) {
			base.InitReferences (objects);
			_components = _components.InitReferences (objects);
			_components.ForEach (c => c.ParentSystem = this);
		}
	}
}
