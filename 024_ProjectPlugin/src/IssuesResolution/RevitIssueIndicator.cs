/*
 * Indicator for Revit issues, recognized by a "/Revit?" prefix. Its view, project and repository
 * item values live in the base class's Params dictionary under keys equal to the property names.
 */
using ProjectWise.Integrations.Common.IRS;

namespace ProjectPlugin.IssuesResolution
{
    public class RevitIssueIndicator : IssueIndicatorBase
    {
        /// <summary>
        /// A new indicator starts with Type set to "/Revit"; the string constructor leaves parsing
        /// to the base class.
        /// </summary>
        public RevitIssueIndicator()
        {
            Type = "/Revit";
        }

        public RevitIssueIndicator(string indicator) : base(indicator)
        {          
        }

        public static new bool Is(string str) => str.StartsWith("/Revit?");

        public string RevitView
        {
            get
            {
                string result;
                // Getters return null when the key is absent, since TryGetValue sets the out value
                // to its default; setters add the key or overwrite it.
                Params.TryGetValue("RevitView", out result);
                return result;
            }
            set
            {
                Params["RevitView"] = value;
            }
        }

        public string PwdiProject
        {
            get
            {
                string result;
                Params.TryGetValue("PwdiProject", out result);
                return result;
            }
            set
            {
                Params["PwdiProject"] = value;
            }
        }

        public string ProjectItemRepositoryId
        {
            get
            {
                string result;
                Params.TryGetValue("ProjectItemRepositoryId", out result);
                return result;
            }
            set
            {
                Params["ProjectItemRepositoryId"] = value;
            }
        }
    }
}
