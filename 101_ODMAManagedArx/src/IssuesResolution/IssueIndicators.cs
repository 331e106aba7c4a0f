/*
 * Indicators are strings of the form "Type?key=value&key=value" with HTML-encoded values, and they
 * are kept as a Type string plus a Params dictionary. The string constructor parses that form and
 * ToString rebuilds it. Named properties read and write fixed keys in Params, and the ACAD
 * subclass adds LayoutId and Location keys and a prefix test.
 */
using IssuesProvider.IrsModel;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Web;

namespace IssuesResolution
{
    class IssueIndicatorBase
    {
        /// <summary>
        /// should be overriden in derived
        /// </summary>
        protected IssueIndicatorBase()
        {
            Params = new Dictionary<string, string>();
        }

        public IssueIndicatorBase(string indicator)
        {
            // The string must contain '?', otherwise propParts[1] throws. Only the text between
            // the first and second '?' is parsed.
            var propParts = indicator.Split('?');
            Type = propParts[0];
            Params = new Dictionary<string, string>();
            // Splits only on an '&' that begins a new "key=" pair. For "a=x&amp;y&b=z", the first
            // '&' is followed by "amp;" and stays inside the value, while the second one splits.
            foreach (var paramPart in Regex.Split(propParts[1], "&(?=[^&;=]*=)"))
            {
                // The limit of 2 keeps any '=' inside the value. Every part must contain '=', and
                // a repeated key makes Add throw.
                var paramKeyValue = paramPart.Split(new[] { '=' }, 2);
                Params.Add(paramKeyValue[0], HttpUtility.HtmlDecode(paramKeyValue[1]));
            }
        }

        public string Type
        {
            get;
            set;
        }

        public Dictionary<string, string> Params
        {
            get;
            set;
        }

        public override string ToString()
        {
            // Aggregate has no seed, so Params must contain at least one entry.
            return Type + '?' + Params.Select(p => p.Key + '=' + HttpUtility.HtmlEncode(p.Value)).Aggregate((a, b) => a + '&' + b);
        }

        public string FileName
        {
            get
            {
                string fn;
                Params.TryGetValue("FileName", out fn);
                return fn;
            }
            set
            {
                Params["FileName"] = value;
            }
        }

        /// <summary>
        /// The getter returns a new list on each call, so changes to it do not reach Params.
        /// Without the key it returns an empty list.
        /// </summary>
        public virtual List<string> ElementId 
        {
            get
            {
                if (Params.ContainsKey("ElementId"))
                    return Params["ElementId"].Split(';').ToList();
                return new List<string>();
            }
            set
            {
                // For example, ["2A","2B"] is stored as "2A;2B". An empty list makes Aggregate
                // throw.
                Params["ElementId"] = value.Aggregate((a, b) => a + ';' + b);
            }
        }
    }

    class ACADIssueIndicator : IssueIndicatorBase
    {
        public ACADIssueIndicator()
        {
            // Setting Type here makes ToString start with "/ACAD?", which is the prefix Is checks
            // for.
            Type = "/ACAD";
        }

        public ACADIssueIndicator(string indicator)
            : base(indicator)
        {
        }

        /// <summary>
        /// GetIndicator uses this to decide whether a stored string is an ACAD indicator.
        /// </summary>
        public static bool Is(string str) 
        {
            return str.StartsWith("/ACAD?");
        }

        public string LayoutId 
        {
            get
            {
                string id;
                Params.TryGetValue("LayoutId", out id);
                return id;
            }
            set
            {
                Params["LayoutId"] = value;
            }
        }

        public string Location
        {
            get
            {
                string loc;
                Params.TryGetValue("Location", out loc);
                return loc;
            }
            set
            {
                Params["Location"] = value;
            }
        }
    }
}
