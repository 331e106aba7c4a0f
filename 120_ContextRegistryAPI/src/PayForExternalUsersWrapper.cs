/*
 * Body for the pay-for-external-users setting: one boolean under the key "payForExternalUsers",
 * which stays false when the key is missing on deserialization.
 */
using System.Runtime.Serialization;

namespace ContextRegistryAPI
{
    [DataContract]
    class PayForExternalUsersWrapper
    {
        private bool pPayForExternalUsers;

        [DataMember(Name = "payForExternalUsers")]
        public bool PayForExternalUsers
        {
            get { return pPayForExternalUsers; }
            set { pPayForExternalUsers = value; }
        }
    }
}
