/*
 * Which file property an attribute maps to; None (0) means none.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public enum AttributeFileAssociation
    {
        None = 0,
        FileName = 1,
        FileSize = 2,
        UploadTime = 3,
    }
}
