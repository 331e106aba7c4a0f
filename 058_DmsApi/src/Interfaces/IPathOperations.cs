namespace DmsApi.Interfaces
{

    // IPathOperations contains methods that obtain information about a local document or folder path.
    public interface IPathOperations
    {

        // EnableCaching Enables or Disables Caching of Mapping odmaid->path this 
        // Mapping  improves searching path for already known odmaid
        bool EnableCaching { get; set; }
        // OdmaIdFromPath gets the ODMA-ID from a given local Document-Path.  
        string OdmaIdFromPath(string workdirPath);

        // PathFromOdmaId gets the local Document-Path from an existing ODMA-ID.
        string PathFromOdmaId(string documentOdmaid);

        // FolderFromPath gets the current folder ODMA-ID from a given local Document-Path or local Folder-Path.
        Folder FolderFromPath(string workdirPath);
                
        // RelativePathToDocument gets a path relative to a master document from a given document-odmaid.
        // For this to work, the master document has to have a file parent!
        string RelativePathToDocument(string masterDocumentOdmaid, string documentOdmaid);

        // IsExistOnDms test if folder, exists on dms 
        bool IsExistOnDms(string workdirPath);
        // InvalidateCache remove all records from cache that belongs to the document
        void InvalidateCache(string documenOdmaid);
        // return odmaid from document moniker
        string OdmaidFromDocumentMoniker(string moniker);
        string OdmaidFromFolderMoniker(string moniker);
    }

}
