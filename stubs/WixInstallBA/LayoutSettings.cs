// Stand-in for the maker's bootstrapper application (WixInstallBA): the bundle's layout (its properties, the UI page
// sequences and the feature tree), read from an XML layout file:
//   <Layout><Property Id="" Value=""/><UISequence Action="Install" Sequence="PageA,PageB"/>
//     <Feature Id="" Name="" Package="" ProductCode="" Installed="false" Checked="true"><FeatureCondition Condition=""/>
//       <Feature .../></Feature></Layout>
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;

namespace WixInstallBA
{
    [XmlRoot("Layout")]
    public class LayoutSettings
    {
        [XmlElement("Property")]
        public List<Property> Properties { get; set; } = new List<Property>();

        [XmlElement("UISequence")]
        public List<UISequence> UISequences { get; set; } = new List<UISequence>();

        [XmlElement("Feature")]
        public List<FeatureNode> Features { get; set; } = new List<FeatureNode>();

        public static LayoutSettings Load(TextReader reader)
        {
            return (LayoutSettings)new XmlSerializer(typeof(LayoutSettings)).Deserialize(reader);
        }
    }

    public class Property
    {
        [XmlAttribute] public string Id { get; set; }
        [XmlAttribute] public string Value { get; set; }
    }

    public class UISequence
    {
        [XmlAttribute] public string Action { get; set; }
        [XmlAttribute] public string Sequence { get; set; }
    }

    public class FeatureCondition
    {
        [XmlAttribute] public string Condition { get; set; }
    }

    /// <summary>A feature as the layout declares it.</summary>
    public class FeatureNode
    {
        [XmlAttribute] public string Id { get; set; }
        [XmlAttribute] public string Name { get; set; }
        [XmlAttribute] public string Description { get; set; }
        [XmlAttribute] public string Package { get; set; }
        [XmlAttribute] public string ProductCode { get; set; }
        [XmlAttribute] public string UpgradeCode { get; set; }
        [XmlAttribute] public long Size { get; set; }
        [XmlAttribute] public bool Visible { get; set; } = true;
        [XmlAttribute] public bool Checked { get; set; }
        [XmlAttribute] public bool Installed { get; set; }

        [XmlElement("FeatureCondition")]
        public List<FeatureCondition> FeatureConditions { get; set; } = new List<FeatureCondition>();

        [XmlElement("Feature")]
        public List<FeatureNode> SubFeatures { get; set; } = new List<FeatureNode>();
    }
}
