/*
 * Data contracts for deserializing the search API's JSON reply. SearchApiJsonResponse holds a
 * response object. SearchApiResponse carries paging counts and a docs array. Each
 * SearchApiResponseDoc describes one user with profile strings and lists of roles and groups.
 */
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using System.Xml.Serialization;
namespace Bentley
{
    /// <summary>
    /// A json response from security token service. Contains the user information and group membership from a search api query
    /// </summary>
    [DataContract]
    public class SearchApiResponseDoc
    {
        [DataMember(Name = "OrganizationName")]
        public string OrganizationName;
        [DataMember(Name = "Email")]
        public string Email;
        [DataMember(Name = "UserId")]
        public string UserId;
        [DataMember(Name = "OrganizationId")]
        public string OrganizationId;
        [DataMember(Name = "FirstName")]
        public string FirstName;
        [DataMember(Name = "LastName")]
        public string LastName;
        [DataMember(Name = "RoleName")]
        public List<string> RoleName;
        /// <summary>
        /// Binding goes by the DataMember Name, not the field name, so GroupNames reads the JSON
        /// key "GroupName". Renaming a field is harmless, but changing a Name breaks the match.
        /// </summary>
        [DataMember(Name = "GroupName")]
        public List<string> GroupNames;
        [DataMember(Name = "IsFederatedGroup")]
        public List<bool> IsFederatedGroups;
        [DataMember(Name = "GroupId")]
        public List<string> GroupIds;
    }
    // response section within the json result
    [DataContract]
    public class SearchApiResponse
    {
        [DataMember(Name = "numFound")]
        public int NumFound;
        [DataMember(Name = "start")]
        public int Start;
        [DataMember(Name = "maxScore")]
        public double MaxScore;
        [DataMember(Name = "docs")]
        public List<SearchApiResponseDoc> Docs;
    }

    // Data contract class
    [DataContract]
    public class SearchApiJsonResponse
    {
        [DataMember(Name = "response")]
        public SearchApiResponse Response;
    }
}
