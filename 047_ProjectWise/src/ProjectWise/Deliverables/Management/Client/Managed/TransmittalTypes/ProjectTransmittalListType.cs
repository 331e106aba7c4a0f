/*
 * List types 1 to 3; zero is unnamed, so a default value matches none.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public enum ProjectTransmittalListType
    {
        Drafts = 0x01,
        Issued = 0x02,
        Submittals = 0x03
    }
}
