using System;

namespace DmsApi.Interfaces
{
    // IDocumentInfo contains methods for obtaining information about a document.
    public interface IDocumentInfo
    {
        // GetName gets the name of the document.
        string GetName(string documenOdmaid);

        // SetName sets the name of the document.
        bool SetName(string documenOdmaid, string newName);

        // GetFileName gets the filename of the document.
        string GetFileName(string documenOdmaid);

        // SetFileName sets the filename of the document.
        bool SetFileName(string documenOdmaid, string newFileName);

        // GetDescription gets the description of the document.
        string GetDescription(string documenOdmaid);

        // GetVersion gets the version string of the document.
        string GetVersion(string documenOdmaid);

        // GetVersionNum gets the version number of the document as a Long.
        // Normally or at least in this library, the version number of a new document is 1
        // and increases by one with each newly filed version of the document.
        long GetVersionNum(string documenOdmaid);

        // GetLatestVersion gets the Moniker of the latest version.
        string GetLatestVersion(string documenOdmaid);

        // GetUpdateTime gets the time of last modification of the document.
        DateTime GetUpdateTime(string documenOdmaid);

        // GetCreateTime gets the creation time of the document.
        DateTime GetCreateTime(string documenOdmaid);

        // GetMimeType gets the MIME type string of the document.
        string GetMimeType(string documenOdmaid);

        // GetState gets the state of the document.
        DocumentStates GetState(string documenOdmaid);

        // GetMoniker gets the persistent moniker of the document. In case of DOCUMENTum, this includes "pmoniker:" and a GUID.
        string GetMoniker(string documenOdmaid);

        // GetIsOutToMe gets a boolean indicating whether the document is checked out to the current user or not.
        bool GetIsOutToMe(string documenOdmaid);

        // GetIsModifiedLocally gets a boolean indicating whether the locally stored document differs from the one in the archive.
        bool GetIsModifiedLocally(string documenOdmaid);

        // GetIsWritable gets a boolean indicating whether the document is writable in general (note a document can never be written if it is checked out by another user).
        bool GetIsWritable(string documenOdmaid);

        // GetRelativePath gets the path of the document as a unix-style string relative to the root folder.
        string GetRelativePath(string documenOdmaid);

        // GetParentFolder gets the moniker of the parent folder.
        string GetParentFolder(string documenOdmaid);

        // GetProfile gets the profile name.
        string GetProfile(string documenOdmaid);

        // GetLastCheckedoutBy gets the name of the user who performed the last check-out of this document.
        string GetLastCheckedoutBy(string documenOdmaid);

        // GetOriginalDocument gets the Moniker of the original if this document is a version.
        string GetOriginalDocument(string documenOdmaid);
    }

}
