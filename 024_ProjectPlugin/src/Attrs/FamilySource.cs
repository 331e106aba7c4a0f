/*
 * Exposes a Revit family's parameters as a list of attributes that is built on first read and
 * sorted by name. On first read, Attributes collects the family's parameters into a dictionary
 * keyed by definition name and skips any named "PwdiProjectId". It then wraps each one in a
 * ParameterAttribute with ViewType.Undefined. The list stays cached until InvalidateAttributes
 * clears it. Name falls back to the owning document's title when the family name is null or empty.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Mappings;
using ProjectPlugin.Utils;

namespace ProjectPlugin.Attrs
{
    /// <summary>
    /// Family attribute source
    /// </summary>
    // ReSharper disable once ClassNeverInstantiated.Global
    public class FamilySource : IAttributeSource
    {
        private readonly Family _family;
        /// <summary>
        /// Cached attribute list; null means it must be rebuilt on the next read of Attributes.
        /// </summary>
        private List<IAttribute> _attrDefs;

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="family">Family</param>
        public FamilySource(Family family)
        {
            _family = family;
        }

        /// <summary>
        /// Attributes enumerable
        /// </summary>
        public IEnumerable<IAttribute> Attributes
        {
            get
            {
                // Returns the cached list, so parameter changes made after the first read only
                // show up after InvalidateAttributes.
                if (_attrDefs != null)
                    return _attrDefs;
                _attrDefs = new List<IAttribute>();
                IDictionary<string, Parameter> map = new Dictionary<string, Parameter>();
                foreach (Parameter param in _family.Parameters)
                {
                    // When two parameters share a definition name, the first one enumerated wins
                    // and later ones are dropped.
                    if (!map.ContainsKey(param.Definition.Name) && param.Definition.Name != "PwdiProjectId")
                    {
                        map.Add(param.Definition.Name, param);
                    }
                }
                // Keys are sorted with the default string comparer, so attribute order depends on
                // names and not on Revit's enumeration order.
                foreach (string k in map.Keys.OrderBy(s => s))
                {
                    _attrDefs.Add(new ParameterAttribute(map[k], ViewType.Undefined));
                }

                return _attrDefs;
            }
        }

        /// <inheritdoc />
        public void InvalidateAttributes()
        {
            // Clearing the cache makes the next Attributes read enumerate the family parameters
            // again.
            _attrDefs = null;
        }

        /// <summary>
        /// Source
        /// </summary>
        public object AttrSource => _family;

        /// <summary>
        /// Name
        /// </summary>
        public string Name => string.IsNullOrEmpty(_family.Name) ? _family.Document.Title : _family.Name;

        /// <summary>
        /// Source of attribute, e.g. Sheet or Model
        /// </summary>
        public string Type => SourceType.Family.ToString();
    }
}
