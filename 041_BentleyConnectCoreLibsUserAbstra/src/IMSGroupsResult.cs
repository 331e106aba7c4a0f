/*
 * Holds group fields as five separate sequences, one for each field, instead of one record per
 * group as IMSGroup does.
 */
using System.Collections.Generic;

namespace Bentley.ConnectCoreLibs.User.Abstractions;

public class IMSGroupsResult
{
    public IEnumerable<string> GroupName { get; set; }

    public IEnumerable<bool> IsEntitlementGroup { get; set; }

    public IEnumerable<string> EntitlementGroupCountry { get; set; }

    public IEnumerable<bool> IsReportingGroup { get; set; }

    public IEnumerable<string> GroupId { get; set; }
}
