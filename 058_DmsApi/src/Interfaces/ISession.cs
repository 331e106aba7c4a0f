using System.Collections.Generic;
using System.Security.Policy;

namespace DmsApi.Interfaces
{
    // ISession contains methods for connection-independent operations.
    // For the time the library is connected to multiple DMSes at one time.
    // This is all the functionality necessary to work effectively with one of these DMSes at one time.
    public interface ISession
    {
        List<IConnection> Connections { get; }

        // Gets the connection where the current operation is performed in
        IConnection ActiveConnection { get; }

        IConnection GetConnectionByDocument(string documentOdmaid);

        IConnection GetConnectionByFolder(string folderOdmaid);

        // Login performs an authentication against the DMS specifying the database and caching the credentials for further same-session server access at this time the client library is connected with at a maximum one DMS at the same time. This might change in future versions to enable cross-DMS-operations.
        bool Login(string datasource);

        // Logout performs a logout from the current DMS. The credentials are deleted from the cache; after this, Login has to be called again.
        bool Logout();

        // LoggedIn returns True if authentication against a DMS has been performed and credentials could be obtained.
        // This does not say anything about the credentials being actually valid at the current DMSetc.
        bool IsLoggedIn { get; }

        // WorkingDirectory gets the base-path of the local mirror of the DMS storage on the local client. 
        // The DMSgateway stores the client-local copies of the working files anywhere in this directory. 
        // This property is normally set in Login and Logout.
        string WorkingDirectory { get; }

        // CurrentUserName gets the users-name of the currently logged in user, if a login has been performed.
        string CurrentUserName { get; }
        
    }
}
