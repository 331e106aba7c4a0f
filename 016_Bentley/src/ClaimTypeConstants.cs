/*
 * Defines string keys that name user claim types, such as name, email, given name, surname,
 * organization and group with their ids, and the issuer.
 */
namespace Bentley
{
	public struct ClaimTypeConstants
	{
		public const string ClaimTypeKeyName = "Name";
	   public const string  ClaimTypeKeyNameId = "NameId";
	   public const string  ClaimTypeKeyEmail = "Email";
	   public const string  ClaimTypeKeyGivenName = "GivenName";
	   public const string  ClaimTypeKeyOrganization = "Organization";
	   public const string  ClaimTypeKeyOrganizationId = "OrganizationId";
	   public const string  ClaimTypeKeySurname =  "Surname";
	   public const string  ClaimTypeKeyGroup =  "Group";
	   public const string  ClaimTypeKeyGroupId =  "GroupId";
	   public const string  ClaimTypeKeyIssuer =  "Issuer";
	}
}
