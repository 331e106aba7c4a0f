/*
 * Holds one group's name, id, entitlement country and entitlement and reporting flags, as returned
 * by the group lookups.
 */
namespace Bentley.ConnectCoreLibs.User.Abstractions;

public class IMSGroup
{
    public string GroupName { get; set; }
    public bool IsEntitlementGroup { get; set; }
    public string EntitlementGroupCountry { get; set; }
    public bool IsReportingGroup { get; set; }
    public string GroupId { get; set; }
}
