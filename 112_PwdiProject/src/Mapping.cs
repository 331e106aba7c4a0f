/*
 * Holds one mapping from a source to a target, with a map from source attribute names to target
 * attribute names. Optional type and display name lookups are keyed by those names, and the
 * mapping is written to and read from an XML element. The UI properties format Source and Target
 * by mapping type. The serialised state is Source, Target, SourceObjectId, Type and one MapItem
 * child per Map entry. Source-side lookups are keyed by Map keys and target-side lookups by Map
 * values.
 */
using System;
using System.Collections.Generic;

namespace PwdiProject
{
    public class Mapping : NamedObjectSerialisable
    {
        /// <summary>
        /// Every dictionary starts empty, so the XML methods can use them without null checks.
        /// </summary>
        public Mapping()
        {
            Map = new Dictionary<string, string>();
            SourcePropertyTypes = new Dictionary<string, string>();
            TargetPropertyTypes = new Dictionary<string, string>();
            SourceDisplayNames = new Dictionary<string, string>();
            TargetDisplayNames = new Dictionary<string, string>();
        }

        #region serialised

        [global::System.ComponentModel.DataAnnotations.Display(ResourceType = typeof(LocalizedString), Name = "From")]
        public string SourceUI
        {
            get
            {
                // Only DocumentToEnvironment and ProjectToDocument get a localized format around
                // Source; any other type shows the raw name.
                if (Type == MappingType.DocumentToEnvironment)
                    return String.Format(LocalizedString.Mapping_SourceUI_Revit_Model___0__, Source);
                else if (Type == MappingType.ProjectToDocument)
                    return String.Format(LocalizedString.Mapping_SourceUI_Project___0__, Source);
                else
                    return Source;
            }
        }

        [global::System.ComponentModel.DataAnnotations.Display(ResourceType = typeof(LocalizedString), Name = "To")]
        public string TargetUI
        {
            get
            {
                // The ProjectToDocument case formats Target with the same string that SourceUI
                // uses for DocumentToEnvironment.
                if (Type == MappingType.DocumentToEnvironment)
                    return String.Format(LocalizedString.Mapping_TargetUI_Environment___0__, Target);
                else if (Type == MappingType.ProjectToDocument)
                    return String.Format(LocalizedString.Mapping_SourceUI_Revit_Model___0__, Target);
                return Target;
            }
        }

        [global::System.ComponentModel.Browsable(false)]
        public string Source { get; set; }

        [global::System.ComponentModel.Browsable(false)]
        public string SourceObjectId { get; set; }

        [global::System.ComponentModel.Browsable(false)]
        public string Target { get; set; }

        [global::System.ComponentModel.Browsable(false)]
        public Dictionary<string, string> Map { get; set; }

        [global::System.ComponentModel.Browsable(false)]
        public Dictionary<string, string> SourcePropertyTypes { get; set; }

        [global::System.ComponentModel.Browsable(false)]
        public Dictionary<string, string> TargetPropertyTypes { get; set; }

        [global::System.ComponentModel.Browsable(false)]
        public Dictionary<string, string> SourceDisplayNames { get; set; }

        [global::System.ComponentModel.Browsable(false)]
        public Dictionary<string, string> TargetDisplayNames { get; set; }

        [global::System.ComponentModel.DataAnnotations.Display(ResourceType = typeof(LocalizedString), Name = "Type")]
        public MappingType Type { get; set; }
        #endregion


        #region read / write xml
        public override void ToXmlElement(global::System.Xml.XmlElement element)
        {
            base.ToXmlElement(element);
            // Null names are written as empty strings, so reading them back gives "" rather than
            // null.
            element.SetAttribute("Target", Target ?? "");
            element.SetAttribute("Source", Source ?? "");
            // The type is stored as its integer value, e.g. a type with value 2 is written as "2"
            // and cast back on read.
            element.SetAttribute("Type", ((int)Type).ToString());
            // Left out when null or empty; reading such an element back leaves SourceObjectId
            // unchanged.
            if (! string.IsNullOrEmpty(SourceObjectId)) element.SetAttribute("SourceObjectId", SourceObjectId);
            foreach (var keyValuePair in Map)
            {
                var mapItem = element.OwnerDocument.CreateElement("MapItem");
                element.AppendChild(mapItem);
                mapItem.SetAttribute("SourceAttr", keyValuePair.Key);
                mapItem.SetAttribute("TargetAttr", keyValuePair.Value);
                string sourceType;
                // Types and display names are written only when a lookup holds the attribute name:
                // source lookups use the key, target lookups the value.
                if (SourcePropertyTypes.TryGetValue(keyValuePair.Key, out sourceType))
                    mapItem.SetAttribute("SourceType", sourceType);
                string targetType;
                if (TargetPropertyTypes.TryGetValue(keyValuePair.Value, out targetType))
                    mapItem.SetAttribute("TargetType", targetType);
                string sourceDisplayName;
                if (SourceDisplayNames.TryGetValue(keyValuePair.Key, out sourceDisplayName))
                    mapItem.SetAttribute("SourceDisplayName", sourceDisplayName);
                string targetDisplayName;
                if (TargetDisplayNames.TryGetValue(keyValuePair.Value, out targetDisplayName))
                    mapItem.SetAttribute("TargetDisplayName", targetDisplayName);
            }
        }

        public override void FromXmlElement(global::System.Xml.XmlElement element)
        {
            base.FromXmlElement(element);
            // A missing Target or Source attribute sets the property to an empty string; a missing
            // Type leaves the current type.
            var valuestoMap = element.Attributes["Target"];
            Target = valuestoMap == null ? "" : valuestoMap.Value;
            valuestoMap = element.Attributes["Source"];
            Source = valuestoMap == null ? "" : valuestoMap.Value;
            valuestoMap = element.Attributes["Type"];
            if (valuestoMap != null)
                Type = (MappingType)int.Parse(valuestoMap.Value);
            valuestoMap = element.Attributes["SourceObjectId"];
            if (valuestoMap != null)
                SourceObjectId = valuestoMap.Value;
            // Only Map is cleared here; the four lookup dictionaries are filled on top of what
            // they already hold.
            Map.Clear();

            foreach (global::System.Xml.XmlElement child in element.SelectNodes("MapItem"))
            {
                // An item with a Key attribute is read as a plain Key/Value pair with no types or
                // display names.
                if (child.Attributes["Key"] != null)
                    Map.Add(child.Attributes["Key"].Value, child.Attributes["Value"].Value);
                else
                {
                    var key = child.Attributes["SourceAttr"].Value;
                    var value = child.Attributes["TargetAttr"].Value;
                    var sourceType = child.Attributes["SourceType"];
                    var targetType = child.Attributes["TargetType"];
                    var sourceDisplayName = child.Attributes["SourceDisplayName"];
                    var targetDisplayName = child.Attributes["TargetDisplayName"];
                    // Map.Add throws on a repeated SourceAttr, so each source attribute may appear
                    // in one item only.
                    Map.Add(key, value);
                    if (sourceType != null) SourcePropertyTypes.Add(key, sourceType.Value);
                    // Target lookups use the indexer, so several source attributes mapped to one
                    // target attribute keep the last type or display name read; source lookups use
                    // Add and throw on a repeated key.
                    if (targetType != null) TargetPropertyTypes[value] = targetType.Value;
                    if (sourceDisplayName != null) SourceDisplayNames.Add(key, sourceDisplayName.Value);
                    if (targetDisplayName != null) TargetDisplayNames[value] = targetDisplayName.Value;
                }
            }
        }
        #endregion
    }
}
