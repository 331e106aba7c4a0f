using System.IdentityModel.Tokens;

namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
	/// <summary>
	/// Defines an interface that builds a claims identity wrapper.
	/// </summary>
	public interface IClaimsIdentityBuilder
	{
		/// <summary>
		/// Create the extended ClaimsIdentity object.
		/// </summary>
		/// <returns>A claim store wrapping the user claims identity</returns>
		IClaimStore CreateClaimsIdentityWrapper();
	}

	public interface IClaimStoreCollection
	{
		void Add(IClaimStore claimStore);
	}

}
