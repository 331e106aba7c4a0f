/*
 * Declares a parameter provider that exposes categories and fills a template from name-value
 * pairs. It takes an optional corrector whose Correct method can rewrite a value in place through
 * ref.
 */
using System.Collections.Generic;

namespace PwdiProjectPresentation.Parameters
{
    public interface IParameterCorrector
    {
        void Correct(string paramName, ref string paramValue);
    }

    public interface IParameterProvider
    {
        string Name { get; }
        List<CategoryBase> Categories { get; }
        string ApplyParameters(string template, Dictionary<string, string> paramValue, IParameterCorrector corrector = null);
    }
}
