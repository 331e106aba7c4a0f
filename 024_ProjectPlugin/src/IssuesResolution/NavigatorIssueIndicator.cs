/*
 * Indicator for issues whose string begins with "/DgnDb?"; it maps the ElementId list to a
 * semicolon-joined RevitConnectorID parameter.
 */
using ProjectWise.Integrations.Common.IRS;
using System.Collections.Generic;
using System.Linq;

namespace ProjectPlugin.IssuesResolution
{
    public class NavigatorIssueIndicator : IssueIndicatorBase
    {
        public NavigatorIssueIndicator(string indicator) : base(indicator)
        {
        }

        /// <summary>
        /// Hides the base class's static Is and checks only the prefix.
        /// </summary>
        public static new bool Is(string str) => str.StartsWith("/DgnDb?");

        public override List<string> ElementId
        {
            get
            {
                // A missing key yields an empty list, and "12;34" yields ["12", "34"]; the setter
                // joins the list back the same way.
                if (Params.ContainsKey("RevitConnectorID"))
                {
                    return Params["RevitConnectorID"].Split(';').ToList();
                }
                return new List<string>();
            }
            set
            {                
                Params["RevitConnectorID"] = string.Join(";", value);
            }
        }
    }
}
