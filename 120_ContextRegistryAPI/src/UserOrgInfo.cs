/*
 * Plain holder for a user's UltimateRefId and organization name, both null until assigned.
 */
namespace ContextRegistryAPI
{
    class UserOrgInfo
    {
        public string UltimateRefId;
        public string OrganizationName;

        public UserOrgInfo()
        {
            UltimateRefId = null;
            OrganizationName = null;
        }
    }
}
