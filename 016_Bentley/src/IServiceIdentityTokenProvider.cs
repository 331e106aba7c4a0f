/*
 * Supplies a service identity security token, either raw or Base64-encoded.
 */
using System.IdentityModel.Tokens;

namespace Bentley
{
	public interface IServiceIdentityTokenProvider
	{
		SecurityToken GetToken();
		string GetTokenBase64(); 
	}
}
