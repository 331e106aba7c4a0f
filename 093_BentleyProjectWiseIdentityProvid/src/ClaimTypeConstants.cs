
namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    /// <summary>
    /// Defines constants for use with the Identity Framework claims.
    /// </summary>
    public static class ClaimTypeConstants
    {
        /// <summary>
        /// Gets the name claim type key.
        /// </summary>
        public const string ClaimTypeKeyName = "Name";

        /// <summary>
        /// Gets the name identifier claim type key.
        /// </summary>
        public const string ClaimTypeKeyNameId = "NameId";

        /// <summary>
        /// Gets the email claim type key.
        /// </summary>
        public const string ClaimTypeKeyEmail = "Email";

        /// <summary>
        /// Gets the given name claim type key.
        /// </summary>
        public const string ClaimTypeKeyGivenName = "GivenName";

        /// <summary>
        /// Gets the organizaiton claim type key.
        /// </summary>
        public const string ClaimTypeKeyOrganization = "Organization";

        /// <summary>
        /// Gets the organization identifier claim type key.
        /// </summary>
        public const string ClaimTypeKeyOrganizationId = "OrganizationId";

        /// <summary>
        /// Gets the surname claim type key.
        /// </summary>
        public const string ClaimTypeKeySurname = "Surname";

        /// <summary>
        /// Gets the group claim type key.
        /// </summary>
        public const string ClaimTypeKeyGroup = "Group";

        /// <summary>
        /// Gets the group identifier claim type key.
        /// </summary>
        public const string ClaimTypeKeyGroupId = "GroupId";

        /// <summary>
        /// Gets the name of the token issuer claim type key
        /// </summary>
        public const string ClaimTypeKeyIssuer = "Issuer";

        /// <summary>
        /// Ims User Id claim type key
        /// </summary>
        public const string ClaimTypeKeyImsId = "ImsId";

        /// <summary>
        /// Gets the ISO code of the user's country
        /// </summary>
        public const string ClaimTypeKeyCountryIso = "CountryIso";

        /// <summary>
        /// Gets the numerical ID as a long for the users ultimate site. 
        /// </summary>
        public const string ClaimTypeKeyUltimateId = "UltimateId";
    }
}
