/*
 * Level and Location are asset members that carry their own attachments. Level adds a number and
 * an elevation to the saved data; Location saves only what NamedWithAttachments writes.
 */
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Xml;
using System.Globalization;

namespace PwdiProject
{
    public class Level : NamedWithAttachments, IAssetItem
    {
        /// <summary>
        /// Creating the list here makes NamedWithAttachments.FromXmlElement read the saved
        /// attachments.
        /// </summary>
        public Level()
        {
            Attachments = new List<Attachment>();
        }
        [global::System.ComponentModel.DataAnnotations.Display(ResourceType = typeof(LocalizedString), Name = "Levelnumber")]
        public int LevelNumber { get; set; }

        [global::System.ComponentModel.DataAnnotations.Display(ResourceType = typeof(LocalizedString), Name = "Elevation")]
        public double Elevation { get; set; }

        /// <summary>
        /// Set by Asset.Add or Asset.InitReferences; Level does not save it itself.
        /// </summary>
        [global::System.ComponentModel.Browsable(false)]
        public Asset ParentAsset { get; set; }

        /// <summary>
        /// Both values are written with the invariant culture, so an elevation of 3.5 is always
        /// stored as "3.5", never "3,5", whatever the machine's locale.
        /// </summary>
        public override void ToXmlElement(XmlElement element)
        {
            base.ToXmlElement(element); // NamedWithAttachments with Attachments
            element.SetAttribute("LevelNumber", LevelNumber.ToString(CultureInfo.InvariantCulture));
            element.SetAttribute("Elevation", Elevation.ToString(CultureInfo.InvariantCulture));
        }

        /// <summary>
        /// A missing attribute reads as 0, and Elevation is parsed with the invariant culture to
        /// match how it was written.
        /// </summary>
        public override void FromXmlElement(XmlElement element)
        {
            base.FromXmlElement(element);
            XmlAttribute attr = element.Attributes["LevelNumber"];
            LevelNumber = attr == null ? 0 : int.Parse(attr.Value);
            attr = element.Attributes["Elevation"];
            Elevation = attr == null ? 0 : double.Parse(attr.Value, CultureInfo.InvariantCulture);
        }
    }


    /// <summary>
    /// Location adds no XML of its own, so ParentAsset and ParentZone are not saved with it;
    /// Asset.InitReferences restores ParentAsset after loading.
    /// </summary>
    public class Location : NamedWithAttachments, IAssetItem
    {
        public Location()
        {
            Attachments = new List<Attachment>();
        }

        [global::System.ComponentModel.Browsable(false)]
        public Asset ParentAsset { get; set; }

        [global::System.ComponentModel.Browsable(false)]
        public Zone ParentZone { get; set; }
    }
}
