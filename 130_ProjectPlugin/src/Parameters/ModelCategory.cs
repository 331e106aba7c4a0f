/*
 * Builds a parameter category for a project document, named by its title, that lists the distinct
 * project-information parameter names in sorted order.
 */
using System.Collections.Generic;
using ZalteRenPresentation.Parameters;
using Autodesk.Revit.DB;
using System.Linq;
using ProjectPlugin.Utils;
using Parameter = ZalteRenPresentation.Parameters.ParameterBase;

namespace ProjectPlugin.Parameters
{
    public class ModelCategory : CategoryBase
    {
        public ModelCategory(Document document)
        {
            Name = document.Title;
            var parameters = new Dictionary<string, Autodesk.Revit.DB.Parameter>();
            foreach (Autodesk.Revit.DB.Parameter param in document.ProjectInformation.Parameters)
            {
                // The ZalteRenId parameter is left out, and for a repeated name the first
                // parameter wins.
                if (!parameters.ContainsKey(param.Definition.Name) &&
                    param.Definition.Name != "ZalteRenId")
                    parameters.Add(param.Definition.Name, param);
            }

            foreach (var param in parameters.OrderBy(p => p.Key))
                _parameters.Add(new ParameterBase() { Name = param.Key });
        }
    }
}
