/*
 * A role: InternalUserPermissions extended with an integer Id.
 */
using BTSTypes;
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public class PWTrRole : InternalUserPermissions
    {
        public int Id;
    }
}
