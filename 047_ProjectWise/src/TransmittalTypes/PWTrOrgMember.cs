/*
 * Holds one organisation membership: organisation name and job title.
 */
namespace TransmittalTypes
{
    public class PWTrOrgMember
    {
        #region Variables
        public string OrgName;

        public string JobTitle;
        #endregion
    }
}
