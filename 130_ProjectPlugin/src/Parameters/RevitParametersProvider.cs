/*
 * Supplies Revit parameter categories and resolves name templates against parameter values.
 * Categories reads the active UI document on every access and returns a new list. The list holds a
 * model category, then a family category for family documents, then one category per sheet or 3D
 * view sorted by title. ApplyParameters replaces $name$ tokens with values from the supplied
 * dictionary and reports problems through the shared error writer.
 */
using ZalteRenPresentation.Parameters;
using ZalteRenPresentation.Messages;
using Autodesk.Revit.DB;
using System.Collections.Generic;
using System.Linq;
using ProjectPlugin.Utils;

namespace ProjectPlugin.Parameters
{
    public class RevitParametersProvider : IParameterProvider
    {
        public List<CategoryBase> Categories
        {
            get
            {
                List<CategoryBase> categories = new List<CategoryBase>();
                var uidoc = Application.Instance.UIApp.ActiveUIDocument;
                // With no active document the list is empty, not null.
                if (null == uidoc)
                    return categories;

                if (null != uidoc.Document.ProjectInformation)
                    categories.Add(new ModelCategory(uidoc.Document));

                if (uidoc.Document.IsFamilyDocument && null != uidoc.Document.OwnerFamily)
                    categories.Add(new FamilyCategory(uidoc.Document.OwnerFamily));

                var views = from v in RevitUtils.GetAllViews(uidoc.Document)
                            where v.ViewType == ViewType.DrawingSheet || v.ViewType == ViewType.ThreeD
                            orderby v.Title
                            select v;
                            
                foreach (var v in views)
                    categories.Add(new ViewCategory(v));

                return categories;
            }
        }

        public string Name => "Revit";

        public string ApplyParameters(string template, Dictionary<string, string> paramValue)
        {
            bool isError = false;
            string arrangedname = template;
            try
            {
                // Splitting on '$' puts token names at odd indexes: "A$x$B$y$" gives
                // ["A","x","B","y",""], so only x and y are looked up.
                string[] values = template.Split(new char[] { '$' });
                int count = template.Count(c => c == '$');
                // An odd number of '$' means a token is not closed, so the template is rejected
                // before any substitution.
                if (((count / 2) * 2) != count)
                {
                    Ump.Provider.WriteError(
                        string.Format(LocalizedStrings.RevitParametersProvider_ApplyParameters_Incorrect_naming_rule___0_,
                                      template), true);

                    isError = true;
                }
                else
                {
                    for (var i = 1; i < values.Length; i += 2)
                    {
                        string value;
                        if (paramValue.TryGetValue(values[i], out value))
                            arrangedname = arrangedname.Replace('$' + values[i] + '$', value);
                        else
                        {
                            Ump.Provider.WriteError(
                                string.Format(
                                    LocalizedStrings.RevitParametersProvider_ApplyParameters_Cannot_resolve_the_parameter___0__,
                                    values[i]), true);

                            // The loop goes on after a miss so every unresolved name is reported,
                            // yet the result is still null.
                            isError = true;
                        }
                    }
                }
            }
            catch
            {
                Ump.Provider.WriteError(LocalizedStrings.RevitParametersProvider_ApplyParameters_Failed_to_apply_name_template, true);

                isError = true;
            }
            // Any reported error gives null; otherwise the caller gets the template with its
            // tokens replaced.
            if (isError) return null;
            return arrangedname;
        }
    }
}
