/*
 * Holds the provider type name for the IMS claims identity provider.
 */
namespace Bentley
{
	public struct ClaimsIdentityProviderConstants
	{
		public const string BentleyImsClaimsIdentityProviderTypeName = @"Bentley IMS";
	}
}
