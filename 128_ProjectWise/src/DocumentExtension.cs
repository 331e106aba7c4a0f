using System;
using System.Linq;
using System.Collections.Generic;
using System.IO;

namespace ProjectWise
{
    /// <summary>
    /// Helper class for documents
    /// </summary>
    public static class DocumentExtension
    {
        /// <summary>
        /// Provides an easier way to select documents by providing default values of null for
        /// docFileName, docName, docDesc and docVersion
        /// </summary>
        /// <param name="docs"></param>
        /// <param name="parent">Identifier of the parent project</param>
        /// <param name="docFileName">Filter: Document file name (including extension)
        /// Use the "%" wildcard to match any set of characters</param>
        /// <param name="docName">Filter: Document description (published name)
        /// Use the "%" wildcard to match any set of characters</param>
        /// <param name="docDesc">Filter: Document description
        /// Use the "%" wildcard to match any set of characters</param>
        /// <param name="docVersion">Filter: Version number</param>
        /// <returns></returns>
        public static Document.Properties[] Select(this Documents docs, ProjectId parent,
            string docFileName = null, string docName = null, string docDesc = null, string docVersion = null)
        {
            return docs.Select(parent, docFileName, docName, docDesc, docVersion);
        }

        /// <summary>
        /// Provides an easier way to download Documents by providing default values
        /// </summary>
        /// <param name="docs"></param>
        /// <param name="doc">The document to download.</param>
        /// <param name="locations">Indicates, if FetchFlags.ReturnCheckoutLocation was set, the locations from
        /// which the document was checked out.</param>
        /// <param name="flags">Flags that specify the download options. The flags might be combined with "|".</param>
        /// <param name="fetchDir">The local working directory where the document will be copied to. When "null"
        /// or "empty" the path specified as the default leading directory will be used
        /// (see WorkingDir.IndependentWorkingDirectory).</param>
        /// <param name="operationContext">Optional OperationContext instance that allows to specify request parameters
        /// for a WCF request call.</param>
        /// <returns></returns>
        public static string Download(this Documents docs, DocumentId doc, out IEnumerable<CheckOutLocation.Properties> locations,
                                    Documents.FetchFlags flags = Documents.FetchFlags.NoChildren,
                                    string fetchDir = null, object operationContext = null)
        {
            return docs.Download(doc, out locations, flags | Documents.FetchFlags.ReturnCheckoutLocation, fetchDir, operationContext);        
        }

        /// <summary>
        /// Provides an easier way to download Documents by providing default values
        /// </summary>
        /// <param name="docs"></param>
        /// <param name="doc">The document to download.</param>
        /// <param name="flags">Flags that specify the download options. The flags might be combined with "|".</param>
        /// <param name="fetchDir">The local working directory where the document will be copied to. When "null"
        /// or "empty" the path specified as the default leading directory will be used
        /// (see WorkingDir.IndependentWorkingDirectory).</param>
        /// <param name="operationContext">Optional OperationContext instance that allows to specify request parameters
        /// for a WCF request call.</param>
        /// <returns></returns>
        public static string Download(this Documents docs, DocumentId doc,
            Documents.FetchFlags flags = Documents.FetchFlags.NoChildren,
            string fetchDir = null, object operationContext = null)
        {
            return docs.Download(doc, flags | Documents.FetchFlags.ReturnCheckoutLocation, fetchDir, operationContext);   
        }

        /// <summary>
        /// A more friendly version of the "Create" function.
        /// </summary>
        /// <param name="docs"></param>
        /// <param name="project">The containing project.</param>
        /// <param name="docName">The published document name.</param>
        /// <param name="sourcePath">Optional path for the source file to create the document from. By default the
        /// document name will be used as file name for the document version.</param>
        /// <param name="fileName"> The document file name to be used for the document version on the file system.
        /// It is recommended to use a short, unique file name to avoid conflicts when checking out the document.
        /// This may improve performance and reduce network traffic.</param>
        /// <param name="description">Optional description for the new document.</param>
        /// <param name="storageId">Specifies the storage area where to create the document initially. When the
        /// default storage area should be used the storageId property is set to null.
        /// This storage area may later on be changed when the document version is locked.
        /// The storageId is not used for references.</param>
        /// <param name="fileType">Optional type of the file to create. When set to "FileType.Unknown", the file type
        /// will be determined by the file extension of the file name.</param>
        /// <param name="iType">Optionalt ItemType of the document to create.</param>
        /// <param name="flags">Flags that specify the behaviour when creating a new document.</param>
        /// <param name="assignGuid">Optional unique identifier for the document to create. By default the identifier
        /// will be created by the server.</param>
        /// <param name="applicationId">Specifies the application that manages the documents of the item type
        /// specified by itemType. If this parameter is not set, the application will be determined by item type.
        /// </param>
        /// <returns></returns>
        public static DocumentId Create(this Documents docs, ProjectId project, string docName,
                                        string sourcePath = null, string fileName = null,
                                        string description = null, int storageId = 0,
                                        Document.FileType fileType = Document.FileType.Unknown,
                                        Document.ItemType iType = Document.ItemType.Document,
                                        Documents.CreationFlag flags = Documents.CreationFlag.Default,
                                        Guid? assignGuid = null, int applicationId = 0)
        {
            return docs.Create(project, docName, sourcePath, fileName, description,
                                storageId, fileType, iType, flags, assignGuid, applicationId);
        }

        /// <summary>
        /// A friendly version of the MoveRename method. This function moves the document to another project and/or renames
        /// the document.The functionality is equal to the shell's move by drag & drop and rename with in-place editing. 
        /// </summary>
        /// <param name="docs"></param>
        /// <param name="sourceDoc">The document to be moved and/or renamed.</param>
        /// <param name="targetProj">The project where to move the document to. If null the project won't change.</param>
        /// <param name="docFileName">Optionally, the file name of the published document can be changed. If null the file
        /// name won't change.</param>
        /// <param name="docName">Optionally, the name of the published document can be changed. This is the name the user
        /// works with and is visible in WorkSpace and WorkSite. This is also the name showing up in views and reports of
        /// ProjectBank for example. Using different document names makes it easy to reuse the document in different
        /// contexts. The link in WorkSpace and WorkSite to and from dependent documents works independently of the document
        /// name. Also ProjectBank will identify dependencies and version links and dynamically adapt any new given name.
        /// To change the name all user must have the document checked in. If null the name won't change.</param>
        /// <param name="docDesc">Optional description for the document.</param>
        /// <param name="workDir">Specifies the local working directory where to perform the function.
        /// If set to null or empty the defaults are used. See the WorkingDir alias for a definition of the locations for shared
        /// or independent local working directories.</param>
        /// <param name="flags">Specifies the desired behavior of this function.</param>
        public static void MoveRename(this Documents docs, DocumentId sourceDoc, ProjectId targetProj,
            string docFileName = null, string docName = null, string docDesc = null, string workDir = null,
            Documents.CopyFlags flags = Documents.CopyFlags.None)
        {
            docs.MoveRename(sourceDoc, targetProj, docFileName, docName, docDesc, workDir, flags);
        }

        /// <summary>
        /// A friendly version of the MoveRename method. This function moves the document to another project and/or renames
        /// the document.The functionality is equal to the shell's move by drag & drop and rename with in-place editing. 
        /// </summary>
        /// <param name="docs"></param>
        /// <param name="sourceDoc">The document to be moved and/or renamed.</param>
        /// <param name="targetDoc">The ID of the document to be replaced by the source document. Please useit
        /// with extreme caution, because the target document(one that is replaced by the source document) is permanently deleted.
        /// If null the target document won't be replaced.</param>
        /// <param name="docFileName">Optionally, the file name of the published document can be changed. If null the file
        /// name won't change.</param>
        /// <param name="docName">Optionally, the name of the published document can be changed. This is the name the user
        /// works with and is visible in WorkSpace and WorkSite. This is also the name showing up in views and reports of
        /// ProjectBank for example. Using different document names makes it easy to reuse the document in different
        /// contexts. The link in WorkSpace and WorkSite to and from dependent documents works independently of the document
        /// name. Also ProjectBank will identify dependencies and version links and dynamically adapt any new given name.
        /// To change the name all user must have the document checked in. If null the name won't change.</param>
        /// <param name="docDesc">Optional description for the document.</param>
        /// <param name="workDir">Specifies the local working directory where to perform the function.
        /// If set to null or empty the defaults are used. See the WorkingDir alias for a definition of the locations for shared
        /// or independent local working directories.</param>
        /// <param name="flags">Specifies the desired behavior of this function.</param>
        public static void MoveRename(this Documents docs, DocumentId sourceDoc, DocumentId targetDoc,
            string docFileName = null, string docName = null, string docDesc = null, string workDir = null,
            Documents.CopyFlags flags = Documents.CopyFlags.None)
        {
            docs.MoveRename(sourceDoc, targetDoc, docFileName, docName, docDesc, workDir, flags);
        }

        /// <summary>
        /// A more friendly version (with default values) of the 'ChangeFile' method.
        /// </summary>
        /// <param name="docs"></param>
        /// <param name="doc">The document.</param>
        /// <param name="filePath">The full path of the source file to replace the current document version's file.</param>
        /// <param name="fileName">An optional new file name, under which the new file will be transferred to the server.</param>
        public static void ChangeFile(this Documents docs, DocumentId doc, string filePath, string fileName = null)
        {
            docs.ChangeFile(doc, filePath, fileName);
        }

        /// <summary>
        /// A friendly version (not exact) of the 'NewVersion' method.
        /// </summary>
        /// <param name="docs"></param>
        /// <param name="doc">The document of which the version is to be marked changed.</param>
        /// <param name="comment">A comment about the version's changes. This is similar to an entry you make in a revision list to
        /// describe changes you make when modifying a file.</param>
        /// <param name="flags">Determines which versions are marked changed. Default value is NewVersionCreationRule.None.</param>
        /// <param name="version">An optional version number or name. If not specified the next version number for the document will
        /// be selected. Version numbers have to be unique within a document. Defining a special version
        /// number or name may help to reference a specific version in ProjectWise Explorer or ProjectBank.</param>
        /// <returns></returns>
        public static Guid NewVersion(this Documents docs, DocumentId doc, string comment = null,
            Documents.NewVersionCreationRule flags = Documents.NewVersionCreationRule.None,
            string version = null)
        {
            return docs.NewVersion(doc, comment, flags, version);
        }

        /// <summary>
        /// A friendly version of the Modify method. Modifies the meta data of one or more documents.
        /// </summary>
        /// <param name="docs"></param>
        /// <param name="doc">The document.</param>
        /// <param name="name">The published document name.</param>
        /// <param name="description">The document description.</param>
        /// <param name="fileName">The document file name.</param>
        /// <param name="fileType">File type of the document.</param>
        /// <param name="itemType">Item type of the document.</param>
        /// <param name="applicationId">Specifies the application that manages the documents of the item type
        /// specified by itemType. If this parameter is not set, the application will be determined by item type.</param>
        /// <param name="departmentId">Specifies the department assigned to the documents. Must be a valid ID for the datasource.</param>
        /// <param name="workspaceProfileId">Specifies the workspace profile assigned to the documents. Must be a valid ID for the
        /// datasource.</param>
        /// <param name="mimeType">Specifies the mime type used for managed fetch operations. Valid values are: 
        /// "application/pwd" for Native Documents, "application/pdf" for PDF documents.</param>
        /// <param name="revision">Revision reference, free formated string.
        /// The revision reference is used in conjunction with Revision Management.</param>
        /// <param name="version">The version name.</param>
        /// <param name="isShareable">Optionally, the shareable flag of the document can be changed. If null the flag will not change.
        /// When the shareable flag of a document is set to false its working version file must remain synchronized
        /// with the version file stored in the vault when a new version is created (which is the default shell behaviour
        /// when this flag is false). If the working version file has been changed by another application inconsistencies
        /// may result.</param>
        public static void Modify(this Documents docs, DocumentId doc,
            string name = null,
            string description = null,
            string fileName = null,
            Document.FileType? fileType = null,
            Document.ItemType? itemType = null,
            int? applicationId = null,
            int? departmentId = null,
            int? workspaceProfileId = null,
            string mimeType = null,
            string revision = null,
            string version = null,
            bool? isShareable = null)
        {
            docs.Modify(doc, name, description, fileName, fileType, itemType,
                applicationId, departmentId, workspaceProfileId, mimeType,
                revision, version, isShareable);
        }
    }
}
