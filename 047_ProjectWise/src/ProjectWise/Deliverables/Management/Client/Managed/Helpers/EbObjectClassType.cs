/*
 * Object kinds numbered 0 to 4; an unset value reads as Unknown.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.Helpers
{
    public enum EbObjectClassType
    {
        Unknown = 0,
        Document,
        Tag,
        Location,
        Project
    }
}
