/*
 * Declares the COM-visible contract for project share storage, and the types that describe each
 * shared file and folder. Folders and files are named by string ids and can be created, listed,
 * updated, moved, sent to the recycle bin, restored, locked and searched. Many operations come in
 * pairs: one takes only the item id, and one also takes a project GUID string, so callers choose
 * the overload that fits the context they hold. Most changes report their outcome as a Boolean,
 * while the synchronous create methods return a string. The async file creation returns a Guid,
 * and the FileCreateComplete event delivers CloudStorageOperationEventArgs.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Mail;
using System.Runtime.InteropServices;
using Bentley.Cloud.ThickClient.Util;

namespace Bentley.Connect.Cloud.Interface
{
    /// <summary>
    /// <para>Provides the access to the File cloud services.</para>
    ///     <see cref="ICloudServiceConnector"/>
    ///     
    /// </summary>
    [ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IProjectShareConnector : ICloudServiceConnector, IDisposable
    {
        /// <summary>
        /// Keyed by the same project GUID string as DoesShareRootFolderExist.
        /// </summary>
        bool CreateShareRootFolder(String projectGuid);
        string CreateShareFolder(String name, String parentId);
        /// <summary>
        /// All four parameters are strings, and the project-scoped overload orders them as
        /// fileName, projectGuid, filePath, parentId. Arguments written in the other overload's
        /// order still compile.
        /// </summary>
        string CreateShareFile(String fileName, String filePath, String userName, String parentId);
        bool CreateSyncFolder(String folderId, String projectId);
        /// <summary>
        /// Needs a userInstanceId in addition to the folder and project ids that CreateSyncFolder
        /// takes.
        /// </summary>
        bool DeleteSyncFolder(String folderId, String userInstanceId, String projectId);
        Boolean DeleteShareFolder(String instanceId);
        Boolean DeleteShareFile(String instanceId);
        Boolean UpdateShareFolder(String folderId, String folderName, String description);
        Boolean UpdateShareFile(String fileId, String fileName, String description);
        Boolean DoesShareRootFolderExist(String projectGuid);
        /// <summary>
        /// This pair takes only the instance id; the GetFiles and GetFolders overloads further down
        /// also take a project GUID string.
        /// </summary>
        List<IProjectShareFolderInfo> GetFolders(String instanceId);
        List<IProjectShareFileInfo> GetFiles(String instanceId);
        /// <summary>
        /// Keyed by a user id rather than by a folder or project.
        /// </summary>
        List<IProjectShareFileInfo> GetMRUFiles(String userId);
        /// <summary>
        /// Move, recycle-bin and restore operations each come as a pair: one with just the item id,
        /// and one that also takes the project GUID string.
        /// </summary>
        Boolean MoveShareFolder(String folderId, String parentFolderId);
        Boolean MoveShareFolder(String folderId, String projectGuid, String parentFolderId);
        Boolean MoveShareFile(String fileId, String parentFolderId);
        Boolean MoveShareFile(String fileId, String projectGuid, String parentFolderId);
        Boolean MoveShareFolderToRecycleBin(String folderId);
        Boolean MoveShareFolderToRecycleBin(String folderId, String projectGuid);
        Boolean MoveShareFileToRecycleBin(String fileId);
        Boolean MoveShareFileToRecycleBin(String fileId, String projectGuid);
        Boolean RestoreShareFolder(String folderId);
        Boolean RestoreShareFolder(String folderId, String projectGuid);
        Boolean RestoreShareFile(String fileId);
        Boolean RestoreShareFile(String fileId, String projectGuid);
        List<String> GetSyncProjects();
        /// <summary>
        /// Project share availability is checked here at organization level, and per project by the
        /// next method.
        /// </summary>
        bool IsProjectShareEnabledForOrganization();
        bool IsProjectShareEnabledForProject(String project);
        string CreateShareFolder(String name, String parentId, String projectGuid);
        string CreateShareFile(String fileName, String projectGuid, String filePath, String parentId, List<ICustomProperty> fileCustomProperties);
        List<IProjectShareFileInfo> GetFiles(String instanceId, String projectGuid);
        List<IProjectShareFolderInfo> GetFolders(String instanceId, String projectGuid);
        Boolean UpdateShareFolder(String folderId, String projectGuid, String folderName, String description);
        /// <summary>
        /// The fullest update: besides name and description it takes custom properties, each
        /// carrying Name, Value and an IsDeleted flag, plus an EnableAdHocChangeset Boolean.
        /// </summary>
        Boolean UpdateShareFile(String fileId, String projectGuid, String fileName, String description, List<ICustomProperty> fileCustomProperties, Boolean EnableAdHocChangeset);
        Boolean DeleteShareFolder(String instanceId, String projectGuid);
        Boolean DeleteShareFile(String instanceId, String projectGuid);

        /// <summary>
        /// Gets the Deleted files based on the projectId.
        /// </summary>
        List<IProjectShareFileInfo> GetRecycleBinFiles(string projectGuid);

        /// <summary>
        /// Gets the deleted floders based in projectId.
        /// </summary>
        List<IProjectShareFolderInfo> GetRecycleBinFolders(string projectGuid);

        /// <summary>
        /// Searches the folders based on query and parent path.
        /// </summary>
        List<IProjectShareFolderInfo> SearchFolders(string projectGuid, string path, string searchString);
        
        /// <summary>
        /// Searches the folders based on the guid and path.
        /// </summary>
        List<IProjectShareFolderInfo> SearchFolders(string projectGuid, string path, DateTime? modifiedTime = null);
       
        /// <summary>
        /// Searches the files based on the projectGuid, path, query, contentType.
        /// </summary>
        List<IProjectShareFileInfo> SearchFiles(string projectGuid, string path, string searchString, string contentType);

       /// <summary>
       /// Searches the files based on the given params
       /// </summary>
        List<IProjectShareFileInfo> SearchFiles(string projectGuid, string path, DateTime? modifiedTime = null);

        /// <summary>
        /// Project share  file create request.
        /// </summary>
        Guid CreateShareFileAsync(String fileName, String projectGuid, String filePath, String parentId, List<ICustomProperty> fileCustomProperties);
        /// <summary>
        /// Lock and unlock take the project id first and the file id second. This is the reverse of
        /// the fileId, projectGuid order used by the move, recycle and restore overloads.
        /// </summary>
        Boolean LockShareFile(String projectId, String FileId);
        Boolean UnlockShareFile(String projectId, String FileId);
        /// <summary>
        /// Declared alongside the inherited CloudNotificationEvent; its
        /// CloudStorageOperationEventArgs carries a single settable Data string, which that type's
        /// own comment says can hold JSON.
        /// </summary>
        event EventHandler<CloudStorageOperationEventArgs> FileCreateComplete;
    }
    /// <summary>
    /// Describes one shared file; only Name, CustomProperties, Deleted and Locked are settable, and
    /// sizes and timestamps are strings rather than numbers or dates.
    /// </summary>
    [ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IProjectShareFileInfo
    {
        String InstanceId { get; }
        String Name { get; set; }
        List<ICustomProperty> CustomProperties { get; set; }
        String CreatedBy { get; }
        String Path { get; }
        String ContentType { get; }
        String CreatedTimeStamp { get; }
        String ModifiedBy { get; }
        String ModifiedTimeStamp { get; }
        String Size { get; }
        String Description { get; }
        String AccessUrl { get; }
        String Alias { get; }
        /// <summary>
        /// Deleted is an int, while Locked beside it is a bool.
        /// </summary>
        int Deleted { get; set; }
        bool Locked { get; set; }
        String ContainerName { get; }
        Boolean FileExists { get; }
        String FileName { get; }
        Boolean RootFile { get; }
        String ParentRelationshipId { get; }
    }
    /// <summary>
    /// Describes one shared folder; it exposes both a read-only FolderName and a settable Name, and
    /// reports IsAutomatedPublishingFolder as a string.
    /// </summary>
    [ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IProjectShareFolderInfo
    {
        String InstanceId { get; }
        String FolderName { get; }
        String CreatedBy { get; }
        String Path { get; }
        String ContentType { get; }
        String CreatedTimeStamp { get; }
        String ModifiedBy { get; }
        String ModifiedTimeStamp { get; }
        Boolean RootFolder { get; }
        String Size { get; }
        String Description { get; }
        String IsAutomatedPublishingFolder { get; }
        String ParentRelationshipId { get; }
        String Name { get; set; }
        int Deleted { get; set; }
    }
}
