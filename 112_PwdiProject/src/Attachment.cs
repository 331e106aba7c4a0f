/*
 * Attachment links a named object to a document, either through a ProjectItem or through the
 * repository fields of its base class. When ProjectItem and its Document are both set, TargetName
 * and the repository getters report the document's values; otherwise they fall back to the stored
 * base values. MasterObject is the owner holding this attachment in its list, and
 * NamedWithAttachments sets it. ProjectItem is saved as a reference, which InitReferences resolves
 * by Id once all objects are loaded.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Xml;

namespace PwdiProject
{
    public class Attachment : RepositoryObjectRef
    {
        #region serialised properties

        [global::System.ComponentModel.Browsable(false)]
        public ulong AttachmentId { get; set; }

        [global::System.ComponentModel.DataAnnotations.Display(ResourceType = typeof(LocalizedString), Name = "AttachmentType_", Order = 10)]
        public InformationType AttachmentType { get; set; }

        #endregion

        [global::System.ComponentModel.Browsable(false)]
        public ProjectItem ProjectItem { get; set; }

        [global::System.ComponentModel.Browsable(false)]
        public NamedWithAttachments MasterObject { get; set; }

        #region read / write xml
        /// <summary>
        /// Name, Description and Id are written here in the same attribute form
        /// NamedObjectSerialisable uses. AttachmentType is stored as its integer value, so an enum
        /// member with value 2 becomes "2".
        /// </summary>
        public override void ToXmlElement(XmlElement element)
        {
            base.ToXmlElement(element);
            if (ProjectItem != null)
                SerialisationUtils.AppendObjectAsRef(element, ProjectItem, "ProjectItem");

            element.SetAttribute("AttachmentType", ((int)AttachmentType).ToString());
            element.SetAttribute("AttachmentId", AttachmentId.ToString());
            element.SetAttribute("Name", Name);
            element.SetAttribute("Description", Description ?? "");
            element.SetAttribute("Id", Id.ToString());
        }

        /// <summary>
        /// A missing AttachmentType reads as 0, and a missing Name or Description as an empty
        /// string. AttachmentId and Id have no default, so an element without them throws, as does
        /// text that does not parse.
        /// </summary>
        public override void FromXmlElement(XmlElement element)
        {
            base.FromXmlElement(element);
            ProjectItem = SerialisationUtils.GetObjectRef<ProjectItem>(element, "ProjectItem");
            var typeAttr = element.Attributes["AttachmentType"];
            AttachmentType = typeAttr == null ? 0 : (InformationType)int.Parse(typeAttr.Value);
            AttachmentId = ulong.Parse(element.Attributes["AttachmentId"].Value);
            XmlAttribute attr = element.Attributes["Name"];
            Name = attr == null ? "" : attr.Value;
            attr = element.Attributes["Description"];
            Description = attr == null ? "" : attr.Value;
            Id = Guid.Parse(element.Attributes["Id"].Value);
        }

        /// <summary>
        /// The ProjectItem read from XML is looked up by its Id. If the Id is not in the
        /// dictionary, or it maps to something other than a ProjectItem, ProjectItem becomes null
        /// and the repository getters fall back to the base values.
        /// </summary>
        public override void InitReferences(Dictionary<Guid, NamedObject> objects)
        {
            if (ProjectItem != null)
            {
                NamedObject tmpTaskObj;
                objects.TryGetValue(ProjectItem.Id, out tmpTaskObj);
                ProjectItem = tmpTaskObj as ProjectItem;
            }
        }
        #endregion

        /// <summary>
        /// Returns the linked item's name when there is one; otherwise returns the repository path.
        /// </summary>
        [global::System.ComponentModel.Browsable(false)]
        public string TargetName { get { return ProjectItem == null ? RepositoryPath : ProjectItem.Name; } }

        /// <summary>
        /// In this and the next three overrides, the setter always writes the base value. A value
        /// set while a ProjectItem with a Document is linked stays hidden until that link is gone.
        /// </summary>
        [global::System.ComponentModel.Browsable(false)]
        public override Repository Repository
        {
            get
            {
                return ProjectItem != null && ProjectItem.Document != null ? ProjectItem.Document.Repository : base.Repository;
            }
            set
            {
                base.Repository = value;
            }
        }

        [global::System.ComponentModel.Browsable(false)]
        public override string RepositoryId
        {
            get
            {
                return ProjectItem != null && ProjectItem.Document != null ? ProjectItem.Document.RepositoryId : base.RepositoryId;
            }
            set
            {
                base.RepositoryId = value;
            }
        }

        [global::System.ComponentModel.DataAnnotations.Display(ResourceType = typeof(LocalizedString), Name = "Document", Order = 30)]
        public override string RepositoryPath
        {
            get
            {
                return ProjectItem != null && ProjectItem.Document != null ? ProjectItem.Document.RepositoryPath : base.RepositoryPath;
            }
            set
            {
                base.RepositoryPath = value;
            }
        }

        [global::System.ComponentModel.Browsable(false)]
        public override bool MetaDataSource
        {
            get
            {
                return ProjectItem != null && ProjectItem.Document != null ? ProjectItem.Document.MetaDataSource : base.MetaDataSource;
            }

            set
            {
                base.MetaDataSource = value;
            }
        }

        [global::System.ComponentModel.Browsable(false)]
        public object Tag { get; set; }
    }
}
