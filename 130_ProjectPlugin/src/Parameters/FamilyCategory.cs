/*
 * Builds a parameter category for a family. It is named after the family's document title, or
 * after a localized fallback when the family has no document. It lists each distinct parameter
 * name of the family once, sorted by name.
 */
using ZalteRenPresentation.Parameters;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using ProjectPlugin.Utils;
using System.Collections.Generic;
using System.Linq;
using Parameter = ZalteRenPresentation.Parameters.ParameterBase;

namespace ProjectPlugin.Parameters
{
    public class FamilyCategory : CategoryBase
    {
        public FamilyCategory(Family family)
        {
            Name = family.Document != null ? family.Document.Title : LocalizedStrings.Family;
            var parameters = new Dictionary<string, Autodesk.Revit.DB.Parameter>();
            foreach (Autodesk.Revit.DB.Parameter param in family.Parameters)
            {
                // Only the first parameter seen for a name is kept, so repeated names give one
                // entry.
                if (!parameters.ContainsKey(param.Definition.Name))
                    parameters.Add(param.Definition.Name, param);
            }

            foreach (var param in parameters.OrderBy(p => p.Key))
                _parameters.Add(new ParameterBase() { Name = param.Key });
        }
    }
}
