/*
 * Builds lists of parameter-name categories from the active Revit document and fills `$`-delimited
 * name templates with parameter values. RevitParametersProvider.Categories rebuilds its list on
 * every get. The list holds the project information, the owning family when the document is a
 * family document, and each sheet, 3D view and schedule. Each category constructor sets its
 * display name and appends one ParameterBase per parameter name, sorted by name, to the inherited
 * _parameters list. ApplyParameters treats every second `$`-separated segment as a parameter name
 * and looks it up in the supplied dictionary. An optional corrector can reformat each value, and
 * the method returns null whenever any error was written.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using ProjectPlugin.Utils;
using PwdiProjectPresentation.Parameters;
using System.Collections.Generic;
using System.Linq;
using Ump = PwdiProjectPresentation.Messages.Ump;

namespace ProjectPlugin.Parameters
{
    public class ViewCategory : CategoryBase
    {
        public ViewCategory(View v)
        {
            Name = v.Title;

            // Only the keys of the returned attributes are used; they are added in key order.
            var attributes = RevitUtils.GetAttributes(v.Parameters, true, false);
            foreach (var attribute in attributes.OrderBy(p => p.Key))
            {
                _parameters.Add(new ParameterBase { Name = attribute.Key });
            }
        }
    }


    public class ModelCategory : CategoryBase
    {
        public ModelCategory(Document document)
        {
            Name = document.Title;

            // Keying by definition name drops repeated names, so the first parameter with a given
            // name wins.
            Dictionary<string, Autodesk.Revit.DB.Parameter> parameters = new Dictionary<string, Parameter>();
            foreach (Autodesk.Revit.DB.Parameter parameter in document.ProjectInformation.Parameters)
            {

                // The PwdiProjectId parameter is left out of the list that is offered.
                if (!parameters.ContainsKey(parameter.Definition.Name) && parameter.Definition.Name != "PwdiProjectId")
                    parameters.Add(parameter.Definition.Name, parameter);
            }

            foreach (var parameter in parameters.OrderBy(p => p.Key))
            {
                _parameters.Add(new ParameterBase {Name = parameter.Key});
            }
        }
    }

    public class FamilyCategory : CategoryBase
    {
        public FamilyCategory(Family family)
        {
            // A family with no document gets the localized generic family name instead of a title.
            Name = family.Document != null ? family.Document.Title : LocalizedStrings.Family;

            Dictionary<string, Autodesk.Revit.DB.Parameter> parameters = new Dictionary<string, Parameter>();
            foreach (Autodesk.Revit.DB.Parameter parameter in family.Parameters)
            {

                // Repeated definition names keep only the first parameter seen.
                if (!parameters.ContainsKey(parameter.Definition.Name))
                    parameters.Add(parameter.Definition.Name, parameter);
            }

            foreach (var parameter in parameters.OrderBy(p => p.Key))
            {
                _parameters.Add(new ParameterBase { Name = parameter.Key });
            }
        }
    }

    public class RevitParametersProvider : IParameterProvider
    {
        public List<CategoryBase> Categories
        {
            get
            {
                List<CategoryBase> categories = new List<CategoryBase>();

                // With no active document the getter returns an empty list.
                UIDocument doc = Application.Instance.UIApp.ActiveUIDocument;

                if (doc != null)
                {
                    //----Properties, document, family
                    if (doc.Document.ProjectInformation != null)
                    {
                        categories.Add(new ModelCategory(doc.Document));
                    }

                    // The family category is only offered while editing a family document.
                    if (doc.Document.IsFamilyDocument && doc.Document.OwnerFamily != null)
                    {
                        categories.Add(new FamilyCategory(doc.Document.OwnerFamily));
                    }

                    //----views, shtets
                    foreach (View v in doc.Document.GetAllViews().Where(v => v.ViewType == ViewType.DrawingSheet || v.ViewType == ViewType.ThreeD || v.ViewType == ViewType.Schedule).OrderBy(v=>v.Title))
                    {
                        categories.Add(new ViewCategory(v));
                    }
                }

                return categories;
            }
        }

        public string Name
        {
            get
            {
                return "Revit";
            }
        }

        public string ApplyParameters(string template, Dictionary<string, string> paramValue, IParameterCorrector iCorrector = null)
        {
            bool isError = false;

            string result = template; // converted result
            try
            {
                // Example: "A-$Level$-$Num$" splits into ["A-","Level","-","Num",""] and contains
                // four '$', so indices 1 and 3 are parameter names.
                string[] splitted = template.Split('$');
                int templatePartCount = template.Count(c => c == '$');

                // is incorrect naming rule?
                if ((templatePartCount / 2) * 2 != templatePartCount)
                {
                    Ump.Provider.WriteError(string.Format(LocalizedStrings.RevitParametersProvider_ApplyParameters_Incorrect_naming_rule___0_, template), true);
                    isError = true;
                    return null;
                }

                // convert template to parameters value
                for (int i = 1; i < splitted.Length; i += 2)
                {
                    string converted;
                    if (paramValue.TryGetValue(splitted[i], out converted))
                    {
                        // to the desired format
                        if (iCorrector != null)
                        {
                            iCorrector.Correct(splitted[i], ref converted);
                        }
                        // Replace rewrites every occurrence of the marker, so a name used twice in
                        // the template is filled in both places in one pass.
                        result = result.Replace("$" + splitted[i] + "$", converted);
                    }
                    else
                    {
                        // error in template: there are no match parameter for some part of template in pwi maping
                        Ump.Provider.WriteError(string.Format(LocalizedStrings.RevitParametersProvider_ApplyParameters_Cannot_resolve_the_parameter___0__, splitted[i]), true);
                        // The loop keeps going, so every unresolved name is reported before null
                        // is returned.
                        isError = true;
                    }
                }
            }
            catch
            {
                // General error while parsing the template
                Ump.Provider.WriteError(LocalizedStrings.RevitParametersProvider_ApplyParameters_Failed_to_apply_name_template, true);
                isError = true;
            }

            if (isError)
            {
                // error while applying the name, return nothing
                return null;
            }

            return result;

        }
    }
}
