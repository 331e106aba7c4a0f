/*
 * Builds a parameter category for one view, named by its title, listing the keys from
 * RevitUtils.GetAttributes for the view's parameters sorted by key.
 */
using ZalteRenPresentation.Parameters;
using Autodesk.Revit.DB;
using ProjectPlugin.Utils;
using System.Linq;

namespace ProjectPlugin.Parameters
{
    public class ViewCategory : CategoryBase
    {
        public ViewCategory(View v)
        {
            Name = v.Title;

            var _params = RevitUtils.GetAttributes(v.Parameters, true);
            foreach(var param in _params.OrderBy(p => p.Key))
            {
                _parameters.Add(new ParameterBase() { Name = param.Key });
            }
        }
    }
}
