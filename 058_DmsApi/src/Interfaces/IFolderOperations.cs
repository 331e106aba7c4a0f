using System;
using System.Collections.Generic;

namespace DmsApi.Interfaces
{

    // IFolderOperations contains methos that manipulate folders.
    public interface IFolderOperations
    {
        // Create creates a new folder.
        string Create(string parentFolderOdmaid, string folderName);

        // GetMoniker returns the Moniker of the given folder.
        string GetMoniker(string folderOdmaid);

        // GetChilds returns a list of child folder MONIKERs inside a folder.
        List<string> GetChilds(string folderOdmaid);

        // GetFiles returns a list of File MONIKERs inside a folder.
        List<string> GetFiles(string folderOdmaid);

        // FindDocument returns a list of matching documents.
        List<string> FindDocument(string localDocumentPath);

        // FindDocument returns a list of matching documents.
        List<string> FindDocument(string folderOdmaid, string documentName);

        // FindDocument returns a list of matching documents below a folder with the given folder ID.
        List<string> FindDocument(Int32 folderId, string documentName);

        // GetParent returns the MONIKER of the folder's parent.
        string GetParent(string folderOdmaid);

        // GetPath returns the Path of the Folder relative to its root folder as a URL-string
        string GetPath(string folderOdmaid);

        // GetLocation returns the Path of the Folder relative to its root folder as a native-OS path
        string GetLocation(string folderOdmaid);

        // GetName gets the name of the folder.
        string GetName(string folderOdmaid);

        // GetParentProject returns the MONIKER of the parent project, or NULL if the folder is not a project folder and has no parent project
        string GetParentProject(string folderOdmaid);

        // IsProject gets a boolean indicating whether the folder has been created as a project folder and is not just a normal folder
        bool IsProject(string folderOdmaid);

        // GetProperties gets a list of properties associated with this folder
        List<ProjectFolderProperty> GetProperties(string folderOdmaid);

        // SetProperties sets a list of properties to this folder, overriding existing values with new ones
        bool SetProperties(string folderOdmaid, List<ProjectFolderProperty> props);

        // GetConnectedProject gets a custom-property GUID as a member if present; Guid.Empty otherwise
        Guid GetConnectedProject(string folderOdmaid);

        // SetConnectedProject sets a custom-property GUID representing the project assigned to this folder
        bool SetConnectedProject(string folderOdmaid, Guid connectedProject);

        // ResetConnectedProject removes a custom-property GUID if present
        bool ResetConnectedProject(string folderOdmaid);

        // CopyFolder copies source folder to destination.
        string CopyFolder(string sourceFolderOdmaid, string destinationFolderOdmaid);
    }

}
