/*
 * Exposes a view's parameters as attributes whose attribute type is the view's type. The list is
 * built from RevitUtils.GetParameters on first read and cached until InvalidateAttributes clears
 * it.
 */
using System.Collections.Generic;
using System.Linq;
using ZalteRenPresentation.Mappings;
using Autodesk.Revit.DB;
using ProjectPlugin.Utils;

namespace ProjectPlugin.ProjectEditors
{
    public class ViewSource : IAttributeSource
    {
        private View _view;
        List<IAttribute> _attrDefs;

        public ViewSource(View view)
        {
            _view = view;
        }
            
        #region IAttributeSource Members

        public IEnumerable<IAttribute> Attributes
        {
            get
            {
                if (null == _attrDefs)
                {
                    _attrDefs = new List<IAttribute>();
                    var paraeters = RevitUtils.GetParameters(_view);
                    // Keys are sorted so attributes appear alphabetically, and internal
                    // definitions marked not visible are skipped.
                    foreach (var key in paraeters.Keys.OrderBy(s => s))
                    {
                        var internalDefinition = paraeters[key].Definition as InternalDefinition;
                        if(null != internalDefinition && !internalDefinition.Visible)
                            continue;
                        // The view's ViewType, such as a sheet or a 3D view, becomes the
                        // attribute's AttributeType string.
                        _attrDefs.Add(new ParameterAttribute(paraeters[key], _view.ViewType));
                    }                    
                }
                return _attrDefs;
            }
        }

        public object AttrSource => _view;

        public string Name => _view.Title;

        public string Type => SourceType.View.ToString();

        public void InvalidateAttributes()
        {
            _attrDefs = null;
        }

        #endregion
    }
}
