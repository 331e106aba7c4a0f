/*
 * Holds an access token and its expiry in Unix seconds; client id and scope are read from
 * OIDCLoginDetails on each access.
 */
using Bentley.Deliverables.Login;

namespace Bentley.Deliverables.WebUI.JSCommunicationData.CallbackFromJS
{
	public class OidcTokenDataResult
	{
		public string AccessToken { get; set; }
		public string ClientId => OIDCLoginDetails.ClientId;
		public string Scope => OIDCLoginDetails.Scope;
		public long ExpirationUnixSeconds { get; set; }
	}
}
