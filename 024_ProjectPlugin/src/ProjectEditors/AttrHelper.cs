using ProjectPlugin.Attrs;
using Autodesk.Revit.DB;
using PwdiProject;
using ProjectPlugin.Utils;
using PwdiProjectPresentation.Mappings;
using System.Collections.Generic;
using System.Linq;

namespace ProjectPlugin.ProjectEditors
{
    public static class AttrHelper
    {
        /// <summary>
        /// Create a list of IAttributeSource from a given Revit document.
        /// </summary>
        /// <param name="document">The source Revit document.</param>
        /// <param name="includeViews">Whether to include all views; otherwise only sheets and 3D views.</param>
        /// <param name="modelOnly">True to include only the model itself.</param>
        /// <returns>List of IAttributeSource.</returns>
        public static List<IAttributeSource> GetAttributeSources(this Document document, bool includeViews, bool modelOnly = false)
        {
            List<IAttributeSource> RetVal = new List<IAttributeSource>();

            if(document.ProjectInformation != null)
            {
                RetVal.Add(new ModelSource(document));
            }
            else if(document.IsFamilyDocument && document.OwnerFamily != null)
            {
                RetVal.Add(new FamilySource(document.OwnerFamily));
            }
            if(!modelOnly)
            {
                IEnumerable<View> views = ((includeViews) ? document.GetAllViews() : document.GetAllViews().Where(v => v.ViewType == ViewType.DrawingSheet || v.ViewType == ViewType.ThreeD));
                RetVal.AddRange(views.Select(v => new ViewSource(v))); 
            }

            return RetVal;
        }
    }
}
