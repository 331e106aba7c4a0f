using System.Collections.Generic;

namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    public class StsUser
    {// NOTE: some properties are left out, since they are not exported in SAML claims
        // either because they are empty (UserState, UserRegion), or because they are
        // already implicitly added (Username -> NameId / IDP)
        public string Email { get; set; }
        public string FirstName { get; set; }
        public List<UserGroup> GroupName { get; set; }
        public string LastName { get; set; }
        public string OrganizationId { get; set; }
        public string OrganizationName { get; set; }
        public string UserId { get; set; }
    public StsUser()
    {
        GroupName = new List<UserGroup>();
    }
}

public class UserGroup
{
    public string GroupName { get; set; }
    public string GroupId { get; set; }
    public bool IsFederatedGroup { get; set; }

    public UserGroup(string groupName, string groupId, bool isFederated)
    {
        GroupName = groupName;
        GroupId = groupId;
        IsFederatedGroup = isFederated;
    }
}
}
