/*
 * Exposes a family's parameters as editable attributes. The attribute list is built on first read
 * and cached until InvalidateAttributes clears it. Parameters added to the family later appear
 * only after invalidation.
 */
using System.Collections.Generic;
using System.Linq;
using ZalteRenPresentation.Mappings;
using Autodesk.Revit.DB;

namespace ProjectPlugin.ProjectEditors
{
    public class FamilySource : IAttributeSource
    {
        private Family _family;
        private List<IAttribute> _attrDefs;

        public FamilySource(Family family)
        {
            _family = family;
        }
        
        #region IAttributeSource Members

        public IEnumerable<IAttribute> Attributes
        {
            get
            {
                if (null == _attrDefs)
                {
                    _attrDefs = new List<IAttribute>();
                    var paraeters = new Dictionary<string, Parameter>();
                    foreach (Parameter param in _family.Parameters)
                    {
                        // Skips ZalteRenId and keeps the first parameter for a repeated name, so
                        // each name yields one attribute in alphabetical order.
                        if (!paraeters.ContainsKey(param.Definition.Name) &&
                            param.Definition.Name != "ZalteRenId")
                            paraeters.Add(param.Definition.Name, param);
                    }
                    foreach (var key in paraeters.Keys.OrderBy(s => s))
                    {
                        // Family parameters are not bound to a view, so ViewType.Undefined becomes
                        // their attribute type.
                        _attrDefs.Add(new ParameterAttribute(paraeters[key], ViewType.Undefined));
                    }                    
                }
                return _attrDefs;
            }
        }

        public void InvalidateAttributes()
        {
            _attrDefs = null;
        }
        
        public object AttrSource => _family;

        /// <summary>
        /// A family with a null or empty name falls back to the title of its document.
        /// </summary>
        public string Name => string.IsNullOrEmpty(_family.Name) ? _family.Document.Title : _family.Name;

        public string Type => SourceType.Family.ToString();

        #endregion
    }
}
