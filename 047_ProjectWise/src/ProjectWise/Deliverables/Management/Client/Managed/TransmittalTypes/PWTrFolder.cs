/*
 * Data holder for a folder: its URI, numeric id, parent id and name.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public class PWTrFolder
    {
        public string Uri;
        public int Id;
        public int ParentId;
        public string Name;
    }
}
