/*
 * Holds a role: an integer Id plus inherited InternalUserPermissions.
 */
namespace TransmittalTypes
{
    public class PWTrRole : InternalUserPermissions
    {
        #region Variables
        public int Id;
        #endregion
    }
    }
