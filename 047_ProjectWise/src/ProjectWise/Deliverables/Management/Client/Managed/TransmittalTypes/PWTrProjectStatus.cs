/*
 * Flags for whether a project exists, is enabled, is accessible and can issue, plus two homepage
 * URLs.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public class PWTrProjectStatus
    {
        public bool Exists;
        public bool IsEnabled;
        public bool HaveAccess;
        public bool CanIssue;
        public string PWDMProjectHomepageUrl;
        public string PPDProjectHomepageUrl;
    }
}
