/*
 * Plain data holder pairing an organization's URI with its name.
 */
namespace BRIRIBEX.Audit.Info
{
    public class Organization
    {
        public string OrganizationUri { get; set; }
        public string Name { get; set; }
    }
}
