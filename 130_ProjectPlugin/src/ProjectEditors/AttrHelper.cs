/*
 * Extension that collects the attribute sources of a document. It adds a model source when project
 * information exists. Otherwise it adds a family source for a family document that has an owner
 * family. It then adds view sources unless modelOnly is set.
 */
using System.Collections.Generic;
using Autodesk.Revit.DB;
using System.Linq;
using ZalteRenPresentation.Mappings;
using ProjectPlugin.Utils;

namespace ProjectPlugin.ProjectEditors
{
    public static class AttrHelper
    {
        public static List<IAttributeSource> GetAttributeSources(this Document document, bool includeViews, bool modelOnly = false)
        {
            List<IAttributeSource> sources = new List<IAttributeSource>();
            if (null != document.ProjectInformation)
                sources.Add(new ModelSource(document));
            else if (document.IsFamilyDocument)
            {
                if(null != document.OwnerFamily)
                    sources.Add(new FamilySource(document.OwnerFamily));
            }
                        
            if (!modelOnly)
            {
                // With includeViews true every view is taken; with false only sheets and 3D views
                // remain, in GetAllViews order with no sorting.
                IEnumerable<View> views = includeViews ? 
                    document.GetAllViews() :
                    from v in document.GetAllViews() where v.ViewType == ViewType.DrawingSheet || v.ViewType == ViewType.ThreeD select v;
                sources.AddRange(from v in views select new ViewSource(v));
            }
            return sources;
        }
    }
}
