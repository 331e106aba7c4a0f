/*
 * Plain holders for a user's profile and group memberships. UserGroup pairs a group's name and id
 * with whether the group is federated. StsUser keeps profile strings plus a list of UserGroup
 * entries, which its constructor starts empty.
 */
using System;
using System.Collections.Generic;
namespace Bentley
{
    /// <summary>
    /// Simple class to hold user/group membership
    /// </summary>
    public class UserGroup
    {
        private string m_groupName;
        private string m_groupId;
        private Boolean m_isFederated;
        public string GroupName
        {
            get { return m_groupName; }
            set { m_groupName = value; }
        }
        public string GroupId
        {
            get { return m_groupId; }
            set { m_groupId = value; }
        }
        public Boolean IsFederatedGroup
        {
            get { return m_isFederated; }
            set { m_isFederated = value; }
        }

        /// <summary>
        /// Values are stored as given, with no check for null or empty.
        /// </summary>
        public UserGroup(string groupName, string groupId, Boolean isFederated)
        {
            m_groupName = groupName;
            m_groupId = groupId;
            m_isFederated = isFederated;
        }
    }

    public class StsUser
    {
        private string m_email;
        private string m_firstName;
        private string m_lastName;
        private string m_organizationId;
        private string m_organizationName;
        private string m_userId;
        /// <summary>
        /// Despite its name, this holds UserGroup objects, each with a name, an id and a federation
        /// flag, not bare group names.
        /// </summary>
        private List<UserGroup> m_groupName;
        public string Email
        {
            get { return m_email; }
            set { m_email = value; }
        }
        public string FirstName
        {
            get { return m_firstName; }
            set { m_firstName = value; }
        }
        public List<UserGroup> GroupName
        {
            get { return m_groupName; }
            set { m_groupName = value; }
        }
        public string LastName
        {
            get { return m_lastName; }
            set { m_lastName = value; }
        }
        public string OrganizationId
        {
            get { return m_organizationId; }
            set { m_organizationId = value; }
        }
        public string OrganizationName
        {
            get { return m_organizationName; }
            set { m_organizationName = value; }
        }
        public string UserId
        {
            get { return m_userId; }
            set { m_userId = value; }
        }

        public StsUser()
        {
            // Starting with an empty list lets callers add groups without a null check; the setter
            // can still replace the list, including with null.
            m_groupName = new List<UserGroup>();
        }
    }
}
