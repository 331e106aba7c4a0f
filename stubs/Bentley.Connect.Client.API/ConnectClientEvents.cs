// Stand-in for the sign-in client's API (Bentley.Connect.Client.API), added by H17 for the CAD plug-in's issues
// palette (101): the sink through which the client tells a caller that the user signed in or out.
namespace Bentley.Connect.Client.API.V1.Interface
{
    public interface IConnectClientEvents
    {
        void UserLoggedInEvent();
        void UserLoggedOutEvent();
    }
}
