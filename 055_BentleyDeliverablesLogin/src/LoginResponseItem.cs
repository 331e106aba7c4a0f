/*
 * Carries one raw login response string from the loopback listener to whoever waits for it, plus a
 * list into which each consumer adds a completion source that reports its LoginResult back.
 */
using IdentityModel.OidcClient;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Bentley.Deliverables.Login
{
    public class LoginResponseItem
    {
        public ICollection<TaskCompletionSource<LoginResult>> LoginResponseProcessedCallbacks { get; } = new List<TaskCompletionSource<LoginResult>>();
        public LoginResponseItem(string loginResponseString)
        {
            LoginResponseString = loginResponseString;
        }
        public string LoginResponseString { get; }
    }
}
