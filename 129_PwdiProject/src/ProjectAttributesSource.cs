/*
 * Records a work area reference plus a connected project's id and name, and writes them to and
 * reads them from an XML element after the base-class fields. WorkAreaUI exposes the work area's
 * repository path for display, or null when no work area is set.
 */
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;
using System.Xml;

namespace PwdiProject
{
    public class ProjectAttributesSource : NamedObjectSerialisable
    {
        [Browsable(false)]
        public RepositoryObjectRef WorkArea { get; set; }

        [Browsable(false)]
        public string ConnectedProjectId { get; set; }
        
        [Display(ResourceType = typeof(LocalizedString), Name = "CONNECTProject")]
        public string ConnectedProjectName { get; set; }

        public override void ToXmlElement(XmlElement element)
        {
            base.ToXmlElement(element);

            // WorkArea becomes a child element only when set; on read, GetObject fetches it from
            // that child.
            if (WorkArea != null)
            {
                SerialisationUtils.AppendObject(element, WorkArea, "WorkArea");
            }

            element.SetAttribute("ConnectedProjectId", ConnectedProjectId);
            element.SetAttribute("ConnectedProjectName", ConnectedProjectName);
        }

        public override void FromXmlElement(XmlElement element)
        {
            base.FromXmlElement(element);

            WorkArea = SerialisationUtils.GetObject<RepositoryObjectRef>(element, "WorkArea");
            // Both attributes must be present on read, because an absent one gives a null
            // XmlAttribute and reading Value then throws.
            ConnectedProjectId = element.Attributes["ConnectedProjectId"].Value;
            ConnectedProjectName = element.Attributes["ConnectedProjectName"].Value;

        }
        [Display(ResourceType = typeof(LocalizedString), Name = "WorkArea")]
        public string WorkAreaUI
        {
            get
            {
                if (WorkArea != null)
                {
                    return WorkArea.RepositoryPath;
                }
                return null;
            }
        }
    }
}
