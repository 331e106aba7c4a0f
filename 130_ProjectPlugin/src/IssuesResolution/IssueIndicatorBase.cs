namespace ProjectPlugin.IssuesResolution
{
    using System.Collections.Generic;
    using System.Linq;
    using System.Text.RegularExpressions;
    using System.Web;

    /// <summary>Base class for issue indicator classes.</summary>
    public class IssueIndicatorBase
    {
        /// <summary>More derived classes should have a default constructor.</summary>
        protected IssueIndicatorBase()
        {
            Params = new Dictionary<string, string>();
        }

        /// <summary>Parse the indicator.</summary>
        /// <param name="indicator">the string which constitutes the indicator</param>
        public IssueIndicatorBase(string indicator)
        {
            var parts = indicator.Split('?');
            Type = parts[0];
            Params = new Dictionary<string, string>();
            foreach (var param in Regex.Split(parts[1], "&(?=[^&;=]*=)"))
            {
                var kv = param.Split(new[] { '=' }, 2);
                Params.Add(kv[0], HttpUtility.HtmlDecode(kv[1]));
            }
        }

        /// <summary>Get or set the type.</summary>
        public string Type { get; set; }

        /// <summary>Get or set the other parameters.</summary>
        public Dictionary<string, string> Params { get; set; }

        /// <returns>the serialized form of this object.</returns>
        public override string ToString()
        {
            return Type + "?" + Params
                .Select(p => p.Key + "=" + HttpUtility.HtmlEncode(p.Value))
                .Aggregate((a, b) => a + "&" + b);
        }

        /// <summary>Get or set the original file name</summary>
        public string FileName
        {
            get
            {
                Params.TryGetValue("FileName", out string fileName);
                return fileName;
            }

            set
            {
                Params["FileName"] = value;
            }
        }

        /// <summary>Get or set the element(s) associated with this issue</summary>
        public virtual List<string> ElementId
        {
            get
            {
                if (Params.ContainsKey("ElementId"))
                    return Params["ElementId"].Split(';').ToList();
                else
                    return new List<string>();
            }

            set
            {
                Params["ElementId"] = string.Join(";", value);
            }
        }
    }

    /// <summary>Represents issues created in a Navigator connected to the current Revit project.</summary>
    public class NavigatorIssueIndicator : IssueIndicatorBase
    {
        /// <summary>Parse the indicator.</summary>
        /// <param name="indicator">the string which constitutes the indicator</param>
        public NavigatorIssueIndicator(string indicator) : base(indicator)
        {
        }

        /// <returns>true if the string constitutes an issue created in a Navigator connected to the current Revit project.</returns>
        public static bool Is(string str) =>
            str.StartsWith("/DgnDb?");

        /// <summary>Get or set the original element ids</summary>
        public override List<string> ElementId
        {
            get
            {
                if (Params.ContainsKey("RevitConnectorID"))
                    return Params["RevitConnectorID"].Split(';').ToList();
                else
                    return new List<string>();
            }

            set
            {
                Params["RevitConnectorID"] = string.Join(";", value);
            }
        }
    }

    /// <summary>Represents issues created in Revit.</summary>
    public class RevitIssueIndicator : IssueIndicatorBase
    {
        /// <summary>Default constructor</summary>
        public RevitIssueIndicator()
        {
            Type = "/Revit";
        }

        /// <summary>Parse the indicator.</summary>
        /// <param name="indicator">the string which constitutes the indicator</param>
        public RevitIssueIndicator(string indicator) : base(indicator)
        {
        }

        /// <returns>true if the string constitutes an issue created in Revit.</returns>
        public static bool Is(string str) =>
            str.StartsWith("/Revit?");

        /// <summary>Get or set the view, if this issue is associated with a specific view</summary>
        public string RevitView
        {
            get
            {
                Params.TryGetValue("RevitView", out string view);
                return view;
            }

            set
            {
                Params["RevitView"] = value;
            }
        }

        /// <summary>Get or set the associated PWDI project's name</summary>
        public string PwdiProject
        {
            get
            {
                Params.TryGetValue("PwdiProject", out string projectName);
                return projectName;
            }

            set
            {
                Params["PwdiProject"] = value;
            }
        }

        /// <summary>Get or set the ID of the project item within the repository</summary>
        public string ProjectItemRepositoryId
        {
            get
            {
                Params.TryGetValue("ProjectItemRepositoryId", out string repositoryId);
                return repositoryId;
            }

            set
            {
                Params["ProjectItemRepositoryId"] = value;
            }
        }
    }
}
