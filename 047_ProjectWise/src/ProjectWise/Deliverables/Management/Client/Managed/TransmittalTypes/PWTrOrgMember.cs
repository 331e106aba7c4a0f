/*
 * Pairs an organization name with a job title for one membership entry.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public class PWTrOrgMember
    {
        public string OrgName;
        public string JobTitle;
    }
}
