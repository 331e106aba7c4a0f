/*
 * Indicator strings of the form Type?key=value&key=value are parsed and rebuilt here. The part
 * before "?" is kept as Type, and the pairs are kept in Params with HTML-decoded values; ToString
 * reverses this and HTML-encodes each value. Typed accessors read and write particular keys.
 * ModelIssueIndicator recognises strings that start with /iModel? and keeps its element ids under
 * ElementIds, separated by spaces rather than semicolons. It also adds BridgeType and modelName.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Web;

namespace ProjectWise.Integrations.Common.IRS
{
    public  class IssueIndicatorBase
    {
        protected IssueIndicatorBase()
        {
            Params = new Dictionary<string, string>();

        }
        public IssueIndicatorBase(string indicator)
        {
            // A string with no "?" has no parts[1] and throws IndexOutOfRangeException; any text
            // after a second "?" is dropped.
            var parts = indicator.Split(new[] { '?' });
            Type = parts[0];
            Params = new Dictionary<string, string>();
            // Splits only at an "&" that is followed by a key and "=", so an "&" inside a value
            // stays: "a=1&b=x&y" gives "a=1" and "b=x&y".
            var keyValPairs = Regex.Split(parts[1], "&(?=[^&;=]*=)");
            foreach(var nvp in keyValPairs)
            {
                // The split limit of 2 keeps any "=" inside the value. A pair with no "=" throws
                // on kv[1], and a repeated key makes Add throw ArgumentException.
                var kv = nvp.Split(new[] { '=' }, 2);
                Params.Add(kv[0], HttpUtility.HtmlDecode(kv[1]));
            }
        }

        public string Type { get; set; }
        public Dictionary<string, string> Params { get;  set; }

        public override string ToString()
        {
            // Aggregate with no seed throws InvalidOperationException when Params is empty. Keys
            // are written without encoding.
            return Type + "?" + Params.Select(p => p.Key + "=" + HttpUtility.HtmlEncode(p.Value)).Aggregate((a, b) => a + "&" + b);
        }

        public string FileName {
            get
            {
                string val;
                Params.TryGetValue("FileName", out val);
                return val;
            }
            set { 
                Params["FileName"] = value;
            } 
        }
        /// <summary>
        /// A missing key gives an empty list. The setter joins with ";", so an empty list stores an
        /// empty string, which reads back as a single empty id.
        /// </summary>
        public virtual List<string> ElementId
        {
            get
            {
                if (Params.ContainsKey("ElementId"))
                {
                    return Params["ElementId"].Split(new [] {';'}).ToList();
                }
                return new List<string>();
            }
            set { 
                Params["ElementId"] = string.Join(";", value);
            }
        }
    }

    public class ModelIssueIndicator : IssueIndicatorBase
    {
        public ModelIssueIndicator(string indicator) : base(indicator) { }

        /// <summary>
        /// A null string throws NullReferenceException.
        /// </summary>
        public static bool Is(string str)
        {
            return str.StartsWith("/iModel?");
        }

        /// <summary>
        /// Splits on single spaces, so two spaces in a row produce an empty id.
        /// </summary>
        public override List<string> ElementId
        {
            get
            {
                if (Params.ContainsKey("ElementIds"))
                {
                    return Params["ElementIds"].Split(new[] { ' ' }).ToList();
                }
                return new List<string>();
            }
            set
            {
                Params["ElementIds"] = string.Join(" ", value);
            }
        }

        public virtual string BridgeType
        {
            get
            {
                string val;
                Params.TryGetValue("BridgeType", out val);
                return val;
            }
            set
            {
                Params["BridgeType"] = value;
            }
        }
        public virtual string ModelName
        {
            get
            {
                string val;
                Params.TryGetValue("modelName", out val);
                return val;
            }
            set
            {
                Params["modelName"] = value;
            }
        }
    }
}
