/*
 * Groups locations in a zone and, like System, stores them as Id references in XML. InitReferences
 * later swaps these for the loaded Location objects and restores each ParentZone link.
 */
using System;
using System.Xml;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;

namespace PwdiProject
{
    public class Zone : NamedWithAttachments, IAssetItem
    {
        public Zone()
        {
            _locations = new List<Location>();
            Attachments = new List<Attachment>();
        }

        /// <summary>
        /// Backed by a private auto-property rather than a field; FromXmlElement and InitReferences
        /// replace the whole list.
        /// </summary>
        [Browsable(false)]
        List<Location> _locations
        {
            get;
            set;
        }


        [Browsable(false)]
        public IEnumerable<Location> Locations
        {
            get { return _locations; }
        }

        /// <summary>
        /// Sets the back link so the location can reach this zone without a lookup.
        /// </summary>
        public void Add(Location c)
        {
            _locations.Add(c);
            c.ParentZone = this;
        }

        public void Remove(Location c)
        {
            _locations.Remove(c);
        }

        [Display(ResourceType = typeof(LocalizedString), Name = "Activity")]
        public string Activity { get; set; }

        [Browsable(false)]
        public Asset ParentAsset { get; set; }

        public override void ToXmlElement(XmlElement element)
        {
            base.ToXmlElement(element);

            if(_locations != null)
            {
                element.AppendCollectionAsRefs(Locations, "Location");
            }
            element.SetAttribute("Activity", Activity);
        }

        public override void FromXmlElement(XmlElement element)
        {
            base.FromXmlElement(element);

            XmlAttribute activity = element.Attributes["Activity"];
            // A missing Activity attribute reads as an empty string.
            Activity = activity != null ? activity.Value : "";
            _locations = element.GetObjectRefs<Location>("Location");
        }

        public override void InitReferences(Dictionary<Guid, NamedObject> objects)
        {
            base.InitReferences(objects);
            // Throws if any stored Id is absent from the dictionary or does not belong to a
            // Location.
            _locations = _locations.InitReferences(objects);
            _locations.ForEach(l => l.ParentZone = this);
        }
    }
}
