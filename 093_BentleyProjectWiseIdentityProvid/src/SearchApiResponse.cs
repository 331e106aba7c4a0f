/*
 * Data contracts for deserializing search API JSON. The Name in each DataMember attribute must
 * match the JSON key exactly, case included, or that property stays unset.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Json;

namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    #region These classes are used for deserializing the JSON files into this POCO for easy handling

    [DataContract]
    public class SearchApiJsonResponse
    {
        /// <summary>
        /// The payload sits under a top-level response key.
        /// </summary>
        [DataMember(Name = "response")]
        public SearchApiResponse Response
        { get; set; }
    }

    [DataContract]
    public class SearchApiResponseDoc
    {
        [DataMember(Name = "OrganizationName")]
        public string OrganizationName { get; set; }

        [DataMember(Name = "Email")]
        public string Email { get; set; }

        [DataMember(Name = "UserId")]
        public string UserId { get; set; }

        [DataMember(Name = "OrganizationId")]
        public string OrganizationId { get; set; }

        [DataMember(Name = "FirstName")]
        public string FirstName { get; set; }

        [DataMember(Name = "LastName")]
        public string LastName { get; set; }

        [DataMember(Name = "RoleName")]
        public List<string> RoleName { get; set; }

        /// <summary>
        /// Group data arrives as three separate lists, names, federation flags and IDs, rather than
        /// as one list of group objects.
        /// </summary>
        [DataMember(Name = "GroupName")]
        public List<string> GroupNames { get; set; }

        [DataMember(Name = "IsFederatedGroup")]
        public List<bool> IsFederatedGroups { get; set; }

        [DataMember(Name = "GroupId")]
        public List<string> GroupIds { get; set; }
    }
    #endregion

}
