/*
 * Named component type with attachments; global:: stops the PwdiProject.System class from hiding
 * the System namespace.
 */
namespace PwdiProject {
	public class ComponentType : NamedWithAttachments {
		public ComponentType () {
			Attachments = new global::System.Collections.Generic.List<Attachment> ();
		}
	}
}
