using System.Linq;

namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    /// <summary>
    /// Defines result fields from the search API.
    /// </summary>
    public static class SearchApiResultFieldConstants
    {
        /// <summary>
        /// Gets the name of the field containing group names.
        /// </summary>
        public const string GroupsField = "GroupName";

        /// <summary>
        /// Gets the name of the field containing group IDs.
        /// </summary>
        public const string GroupIdsField = "GroupId";
    }
}
