/*
 * Turns the connect client's login and logout callbacks into one SignInStatusChanged event,
 * carrying true for login and false for logout; with no subscriber, the callbacks do nothing.
 */
using Bentley.Connect.Client.API.V1.Interface;

namespace IssuesResolution
{
    class ConnectClientEvents : IConnectClientEvents
    {
        public delegate void SignalChange(bool change);
        public event SignalChange SignInStatusChanged;

        void IConnectClientEvents.UserLoggedInEvent()
        {
            if (null != SignInStatusChanged)
                SignInStatusChanged(true);
        }

        void IConnectClientEvents.UserLoggedOutEvent()
        {
            if (null != SignInStatusChanged)
                SignInStatusChanged(false);
        }
    }
}
