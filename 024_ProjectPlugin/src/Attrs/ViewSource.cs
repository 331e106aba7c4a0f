/*
 * Exposes a Revit view's parameters as attributes, each tagged with that view's ViewType. The
 * parameter map comes from RevitUtils.GetParameters. Its keys are sorted by name, and internal
 * definitions that are not visible are dropped. The result is cached until InvalidateAttributes
 * clears it, and the source is named by the view's title.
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
    /// Source of project attributes
    /// </summary>
    public class ViewSource : IAttributeSource
    {
        private readonly View _view;
        /// <summary>
        /// Cached attribute list; null means it must be rebuilt on the next read of Attributes.
        /// </summary>
        private List<IAttribute> _attrDefs;

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="view">View</param>
        public ViewSource(View view)
        {
            _view = view;
        }

        /// <summary>
        /// Attributes enumerable
        /// </summary>
        public IEnumerable<IAttribute> Attributes
        {
            get
            {
                if (_attrDefs == null)
                {
                    _attrDefs = new List<IAttribute>();
                    // The map keyed by parameter name comes from RevitUtils, so any de-duplication
                    // or exclusions are decided there.
                    var map = RevitUtils.GetParameters(_view);
                    foreach (var k in map.Keys.OrderBy(s => s))
                    {
                        var prop = map[k].Definition as InternalDefinition;
                        // Definitions that are not InternalDefinition are always kept; internal
                        // ones only when Visible is true.
                        if (prop == null || prop.Visible)
                        {
                            // Passing the view's own ViewType makes each attribute's AttributeType
                            // report the kind of view it came from.
                            _attrDefs.Add(new ParameterAttribute(map[k], _view.ViewType));
                        }
                    }
                }
                return _attrDefs;
            }
        }

        /// <summary>
        /// Source
        /// </summary>
        public object AttrSource => _view;

        /// <summary>
        /// Name
        /// </summary>
        public string Name => _view.Title;

        /// <summary>
        /// Source of attribute, e.g. Sheet or Model
        /// </summary>
        public string Type => SourceType.ViewParameter.ToString();

        /// <inheritdoc />
        public void InvalidateAttributes()
        {
            // Clearing the cache makes the next Attributes read re-query the view's parameters.
            _attrDefs = null;
        }
    }
}
