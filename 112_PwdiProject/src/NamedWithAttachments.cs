/*
 * Adds a list of attachments that are saved inside their owner, read back as full objects rather
 * than references, and tied to the owner through each attachment's MasterObject.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Xml;

namespace PwdiProject
{
    public class NamedWithAttachments : NamedObjectSerialisable
    {
        [global::System.ComponentModel.Browsable(false)]
        public List<Attachment> Attachments { get; set; }

        public void LinkAttachmentsToThis()
        {
            if (Attachments != null)
                Attachments.ForEach(at => at.MasterObject = this);
        }

        #region read / write xml
        public override void ToXmlElement(XmlElement element)
        {
            base.ToXmlElement(element);
            SerialisationUtils.AppendCollectionIntoRoot(element, Attachments, "Attachment");
        }

        public override void FromXmlElement(XmlElement element)
        {
            base.FromXmlElement(element);
            // Attachments are read only when the list already exists, which the Asset, Level and
            // Location constructors ensure; a null list stays null.
            if (Attachments != null)
                Attachments = SerialisationUtils.GetObjects<Attachment>(element, "Attachment");
        }

        /// <summary>
        /// Re-links each attachment to this owner and lets it resolve its ProjectItem.
        /// </summary>
        public override void InitReferences(Dictionary<Guid, NamedObject> objects)
        {
            foreach (var attach in Attachments)
            {
                attach.MasterObject = this;
                attach.InitReferences(objects);
            }
        }
        #endregion
   }
}
