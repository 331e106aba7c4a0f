using System;
using System.Collections.Generic;

namespace DmsApi.Interfaces
{
    public delegate void DocumentChangedEventHandler(object sender, DocumentChangedEventArgs e);

    public delegate void DocumentOpenedEventHandler(object sender, DocumentOpenedEventArgs e);

    /// <summary>
    /// Operations with document attributes
    /// </summary>
    public interface IAttributeOperations
    {
        void Update(string documenOdmaid, string mappingName);

        void Refresh(string documenOdmaid, string mappingName);

        void Set(string documenOdmaid, string mappingName, AttributeInfo attr, bool updateNow);

        AttributeInfo Get(string documenOdmaid, string mappingName, AttributeInfo attr, Int64 hierarchyType, Int64 hierarchyOffset);

        bool NeedUpdateOnOpen(string documenOdmaid, string mappingName);

        /// <summary>
        /// Name of the default attribute mapping
        /// </summary>
        string DefaultMapping { get; }
    }

    /// <summary>
    /// Connection operations
    /// </summary>
    public interface IConnection
    {
        /// <summary>
        /// Logs user in.
        /// </summary>
        /// <returns></returns>
        bool Login();

        /// <summary>
        /// Gets localpath to the working folder of the connection/datasource combination
        /// </summary>
        string WorkingFolder { get; }

        /// <summary>
        /// Logs user off.
        /// </summary>
        /// <returns></returns>
        bool Logout();

        List<string> OpenedDocuments { get; }

        /// <summary>
        /// Get or set whether to keep in memory opened documents while connection closed or change its setting
        /// </summary>
        bool EnableCaching { get; set; }

        /// <summary>
        /// Gets datasource of opened connection
        /// </summary>
        string Datasource { get; }

        /// <summary>
        /// Gets user of opened connection
        /// </summary>
        string User { get; }

        /// <summary>
        /// Shows if user is logged int o datasource
        /// </summary>
        bool IsLoggedIn { get; }

        Folder RootDatasourceFolder { get; }

        /// <summary>
        /// Returns list of users avaliable to currently connected user.
        /// </summary>
        /// <returns>List of users which is avaliable for opening documents</returns>
        List<string> Users { get; }

        /// <summary>
        /// Returns information about all environments.
        /// </summary>
        /// <returns>An <see cref="Environment"/> array</returns>
        List<Environment> Environments { get; }

        /// <summary>
        /// Returns information about all workflows.
        /// </summary>
        /// <returns>An <see cref="Workflow"/> array</returns>
        List<Workflow> Workflows { get; }

        /// <summary>
        /// Gets OdmaId of the document from local path to it
        /// </summary>
        /// <param name="workdirPath"></param>
        /// <returns></returns>
        string OdmaIdFromPath(string workdirPath);

        /// <summary>
        /// Gets absolute local path of the document by its OdmaId. Returns null if document is not exist in workdir.
        /// </summary>
        /// <param name="documentOdmaid"></param>
        /// <returns></returns>
        string PathFromOdmaId(string documentOdmaid);

        /// <summary>
        /// Invalidates cache for the speciifed document, the document will be requested from server.
        /// </summary>
        /// <param name="documenOdmaid"></param>
        void InvalidateCache(string documenOdmaid);
    }

    /// <summary>
    /// DMS provider common functions
    /// </summary>
    public interface IDmsProvider : IConnectionSettings, IPathOperations, ISession, IFeatureTracking, ILogger
    {
        /// <summary>
        /// Storage of documents for provider
        /// </summary>
        DmsApi.Storage.DocumentStorage Storage { get; }

        /// <summary>
        /// References operations
        /// </summary>
        IReferenceOperations References { get; }

        /// <summary>
        /// Satellites operations
        /// </summary>
        ISatelliteOperations Satellites { get; }

        /// <summary>
        /// Operations that related to acquiring the document from DMS
        /// </summary>
        IDocumentOperations Document { get; }

        /// <summary>
        /// Operations that related to getting the information about document 
        /// </summary>
        IDocumentInfo DocumentInfo { get; }

        /// <summary>
        /// Operations with document attributes
        /// </summary>
        IAttributeOperations Attributes { get; }

        /// <summary>
        /// Folder operations
        /// </summary>
        IFolderOperations Folder { get; }

        /// <summary>
        /// User interface operations
        /// </summary>
        IDmsUI UI { get; }

        IEnvironmentOperations Environment { get; }

        IWorkflowOperations Workflow { get; }

        /// <summary>
        /// Initialises provider
        /// </summary>
        /// <param name="application">Name of the application is a path to the FACache folder in the user's application data. FACache is a folder where provider store information about the product.</param>
        /// <param name="parentWindowHandle">Handle of the application that is used as parent for all ODMA windows</param>
        /// <returns></returns>
        bool Initiliase(string application, IntPtr parentWindowHandle);

        /// <summary>
        /// Uninitliases provider
        /// </summary>
        /// <returns></returns>
        bool Uninitialise();

        event DocumentOpenedEventHandler DocumentOpened;

        IPollingSet CreatePollingSet();
    }

    /// <summary>
    /// Provider UI operations
    /// </summary>
    public interface IDmsUI
    {
        /// <summary>
        /// Displays DMS log-in window.
        /// </summary>
        DmsDialogResult Login();

        /// <summary>
        /// Starts "Select Document" dialog to strart with certain filters
        /// </summary>
        /// <param name="title"></param>
        /// <param name="filter"></param>
        /// <param name="folderOdmaid"></param>
        /// <param name="allowLocalSelection"></param>
        /// <param name="allowDSSwitch"></param>
        /// <param name="readOnlySelected"></param>
        /// <param name="documentodmaid"></param>
        /// <returns></returns>
        DmsDialogResult SelectDocument(string title, string filter, string folderOdmaid, bool allowLocalSelection, bool allowDSSwitch, ref bool readOnlySelected, out string documentodmaid);

        /// <summary>
        /// Starts "Select Documents" dialog to strart with certain filters
        /// </summary>
        /// <param name="title"></param>
        /// <param name="filter"></param>
        /// <param name="folderOdmaid"></param>
        /// <param name="allowLocalSelection"></param>
        /// <param name="allowDSSwitch"></param>
        /// <param name="readOnlySelected"></param>
        /// <param name="selectedDocumentsOdmaids"></param>
        /// <returns></returns>
        DmsDialogResult SelectDocuments(string title, string filter, string folderOdmaid, bool allowLocalSelection, bool allowDSSwitch, ref bool readOnlySelected, out List<string> selectedDocumentsOdmaids);

        /// <summary>
        /// Displays DMS folder selection window.
        /// </summary>
        /// <param name="title">Title of the window</param>
        /// <param name="canCreateNew">Can user create a new folder from this window?</param>
        /// <param name="allowLocalSelection"></param>
        /// <param name="folderOdmaid">String containing the folder's Odma Id.</param>
        /// <returns>Result of the operation</returns>
        DmsDialogResult SelectFolder(string title, bool canCreateNew, bool allowLocalSelection, ref string folderOdmaid);

        /// <summary>
        /// Displays DMS folder selection window.
        /// </summary>
        /// <param name="title">Title of the window</param>
        /// <param name="canCreateNew">Can user create a new folder from this window?</param>
        /// <param name="allowLocalSelection"></param>
        /// <param name="folderOdmaid">String containing the folder's Odma Id.</param>
        /// <param name="allowDatasourceSwitch"></param>
        /// <returns>Result of the operation</returns>
        DmsDialogResult SelectFolder(string title, bool canCreateNew, bool allowLocalSelection, ref string folderOdmaid, bool allowDatasourceSwitch);

        /// <summary>
        /// Displays DMS Save As window.
        /// </summary>
        /// <param name="title">Title of the window</param>
        /// <param name="existingDocumenOdmaid"></param>
        /// <param name="formats">Aviable for saving formats</param>
        /// <param name="defaultFormat">Default save format</param>
        /// <param name="defaultName">Default name of the save document</param>
        /// <param name="defaultFolder">Default folder</param>
        /// <param name="newDocumentodmaid">When this function returns, contains the document odmaid of the saved document.</param>
        /// <param name="bHideSaveInApp">Do not show SaveInApp checkbox</param>
        /// <param name="bIgnoreReferences">Do not show Ignore External Attachments checkbox</param>
        /// <param name="bNoWizard">Is wizard disabled?</param>
        /// <param name="allowDSSwitch">Allow Datasource switch</param>
        /// <param name="allowComments"></param>
        /// <param name="formatSelectionForm"></param>
        /// <returns></returns>
        DmsDialogResult SaveAsDocument(string title, string existingDocumenOdmaid, List<SaveFormat> formats, SaveFormat defaultFormat, string defaultName, Folder defaultFolder, out string newDocumentodmaid, bool bHideSaveInApp, bool bIgnoreReferences, bool bNoWizard, bool allowDSSwitch, bool allowComments, IFormatSelectionForm formatSelectionForm);

        /// <summary>
        /// Displays DMS native properties window of the specified document.
        /// </summary>
        /// <param name="documenOdmaid"></param>
        /// <returns></returns>
        DmsDialogResult DocumentProperties(string documenOdmaid);

        /// <summary>
        /// Displays DMS import dialog.
        /// </summary>
        /// <param name="title">Title of the window</param>
        /// <param name="localPath">Path of the file to be imported</param>
        /// <param name="defaultFolder"></param>
        /// <param name="documentodmaid">When this function returns, contains the Odma string of the imported document.</param>
        /// <returns>Result of the operation.</returns>
        DmsDialogResult ImportDocument(string title, string localPath, Folder defaultFolder, out string documentodmaid, bool noWizard, bool allowDSSwitch, bool allowComments);

        /// <summary>
        /// Shows references reloading dialog
        /// </summary>
        /// <param name="title"></param>
        /// <param name="allDocuments"></param>
        /// <param name="documentsSelectedToReload"></param>
        /// <param name="sleepPeriod"></param>
        /// <returns></returns>
        DmsDialogResult SelectDocumentsToReload(string title, List<string> allDocuments, List<string> documentsSelectedToReload, out int sleepPeriod);

        /// <summary>
        /// Opens ODMA Import Folder Dialog (in select derictory mode)
        /// </summary>
        /// <param name="folderOdmaid">Folder where to paste folder</param>
        /// <param name="localDirectoryPath">Where to copy folder from</param>
        /// <returns></returns>
        DmsDialogResult ImportFolder(string folderOdmaid, string localDirectoryPath);

        /// <summary>
        /// Displays DMS Check In window.
        /// </summary>
        /// <param name="title">Title of the window.</param>
        /// <param name="documents">List of the document odmaids</param>
        /// <param name="leaveCopy">Is check-in to leave the copy of the document local or free from disk</param>
        /// <returns>Result of the operation <see cref="CloseDialogResult"/></returns>
        CloseDialogResult CloseDialog(string title, List<string> documents, bool leaveCopy);

        /// <summary>
        /// Displays DMS comment window.
        /// </summary>
        /// <param name="title">Title of the window</param>
        /// <param name="comment">Contains the comment information when this function returns.</param>
        /// <returns>Result of the operation.</returns>
        DmsDialogResult CommentDialog(string title, out string comment);

        /// <summary>
        /// Displays DMS About window.
        /// </summary>
        /// <param name="productName">Product name in the window</param>
        /// <param name="productVersion">Product version in the window</param>
        /// <param name="productVersionComment">Product version comment in the window</param>
        /// <param name="copyRight">Product copyright in the window</param>
        /// <param name="portionCopyRight">Portion copyright in the window</param>
        /// <returns>Result of the operation.</returns>
        DmsDialogResult AboutDialog(string productName, string productVersion = null, string productVersionComment = null, string copyRight = null, string portionCopyRight = null);

        /// <summary>
        /// Displays help
        /// </summary>
        /// <param name="helpTopicToDisplay">Topic of help</param>
        /// <returns>Result of the operation.</returns>
        bool DisplayHelpTopic(string helpTopicToDisplay);
    }
}
