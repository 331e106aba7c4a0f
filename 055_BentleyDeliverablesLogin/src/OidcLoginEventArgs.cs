/*
 * Event payloads raised by OidcLogin: LoginEventArgs and RefreshEventArgs each carry the
 * SavedToken that was just set, which the handlers use to persist its refresh token.
 */
using System;

namespace Bentley.Deliverables.Login
{
    public class LoginEventArgs : EventArgs
    {
        public LoginEventArgs(SavedToken savedToken)
        {
            this.SavedToken = savedToken;
        }

        public SavedToken SavedToken { get; set; }
    }

    public class RefreshEventArgs : EventArgs
    {
        public RefreshEventArgs(SavedToken savedToken)
        {
            this.SavedToken = savedToken;
        }
        public SavedToken SavedToken { get; set; }
    }
}
