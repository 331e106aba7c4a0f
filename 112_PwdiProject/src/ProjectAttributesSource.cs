/*
 * Stores a work-area reference and a connected project's id and name. ToXmlElement writes them
 * after the base class data, and FromXmlElement reads them back in the same shape. The work area
 * is written as a child object only when it is set, while the two strings are always written as
 * attributes. WorkAreaUI exposes the work area's repository path for display.
 */
using System.Xml;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel;
namespace PwdiProject
{
    public class ProjectAttributesSource : NamedObjectSerialisable
    {
        #region Serialised Data

        [Browsable(false)]
        public RepositoryObjectRef WorkArea { get; set; }

        [Browsable(false)]
        public string ConnectedProjectId { get; set; }

        [Display(ResourceType = typeof(LocalizedString), Name = "CONNECTProject")]
        public string ConnectedProjectName { get; set; }

        #endregion

        public override void ToXmlElement(XmlElement element)
        {
            base.ToXmlElement(element);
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
            // WorkArea is read even when ToXmlElement skipped it, so whatever GetObject returns
            // for an absent child becomes the value.
            WorkArea = SerialisationUtils.GetObject<RepositoryObjectRef>(element, "WorkArea");
            // A missing attribute becomes an empty string, so after a read neither
            // ConnectedProjectId nor ConnectedProjectName is null.
            var connectedProjectId = element.Attributes["ConnectedProjectId"];
            ConnectedProjectId = connectedProjectId != null ? connectedProjectId.Value : "";
            var connectedProjectName = element.Attributes["ConnectedProjectName"];
            ConnectedProjectName = connectedProjectName != null ? connectedProjectName.Value : "";
        }

        #region UI Data

        [Display(ResourceType = typeof(LocalizedString), Name = "WorkArea")]
        public string WorkAreaUI
        {
            get
            {
                // Returns null when no work area is set, not an empty string, so callers should
                // expect null here.
                if (WorkArea != null)
                   return WorkArea.RepositoryPath;
                return null;;
            }
        }

        #endregion
    }
}
