/*
 * Snapshot of a signed-in session, built either from an interactive LoginResult or from a refresh
 * response plus user info. Both constructors read the email and sub claims and trim their values.
 */
using IdentityModel.OidcClient;
using IdentityModel.OidcClient.Results;
using System;
using System.Linq;

namespace Bentley.Deliverables.Login
{
    public class SavedToken
    {
        public SavedToken(LoginResult loginResult)
        {
            this.AccessToken = loginResult.AccessToken;
            this.RefreshToken = loginResult.RefreshToken;
            this.AccessTokenExpiration = loginResult.AccessTokenExpiration;
            this.AuthenticationTime = loginResult.AuthenticationTime;
            // The difference between expiry and authentication time: an expiry one hour after
            // authentication gives 3600.
            this.ExpiresInSeconds = (loginResult.AccessTokenExpiration - loginResult.AuthenticationTime).TotalSeconds;
            // First() throws InvalidOperationException when there is no email claim, and likewise
            // for sub below.
            this.Email = loginResult.User.Claims.Where(c => c.Type == "email").First().Value.Trim();
            this.UserId = loginResult.User.Claims.Where(c => c.Type == "sub").First().Value.Trim();
        }
        public SavedToken(RefreshTokenResult refreshTokenResponse, UserInfoResult userInfo)
        {
            this.AccessToken = refreshTokenResponse.AccessToken;
            this.RefreshToken = refreshTokenResponse.RefreshToken;
            this.AccessTokenExpiration = refreshTokenResponse.AccessTokenExpiration;
            // auth_time is read as Unix seconds; if it is missing or not an integer, the current
            // local time is used instead.
            if (int.TryParse(userInfo.Claims.Where(c => c.Type == "auth_time").FirstOrDefault()?.Value.Trim(), out var newAuthTime))
            {
                this.AuthenticationTime = DateTimeOffset.FromUnixTimeSeconds(newAuthTime).DateTime;
            }
            else
            {
                this.AuthenticationTime = DateTime.Now;
            }
            // Measured from AuthenticationTime as set above, so it depends on which branch was
            // taken.
            this.ExpiresInSeconds = (refreshTokenResponse.AccessTokenExpiration - AuthenticationTime).TotalSeconds;
            this.Email = userInfo.Claims.Where(c => c.Type == "email").First().Value.Trim();
            this.UserId = userInfo.Claims.Where(c => c.Type == "sub").First().Value.Trim();
        }

        /// <summary>
        /// Always "Bearer", whatever the token response says.
        /// </summary>
        public string TokenType { get { return "Bearer"; } }
        public string AccessToken { get; }
        public string RefreshToken { get; }
        public DateTime AccessTokenExpiration { get; }
        public DateTime AuthenticationTime { get; }
        public double ExpiresInSeconds { get; }
        public string Email { get; }
        public string UserId { get; }
    }
}
