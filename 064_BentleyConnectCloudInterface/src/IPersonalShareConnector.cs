using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Mail;
using System.Runtime.InteropServices;

namespace Bentley.Connect.Cloud.Interface
{
    /// <summary>
    /// <para>Provides the access to the File cloud services.</para>
    ///     <see cref="ICloudServiceConnector"/>
    ///     
    /// </summary>
    [ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface  IPersonalPublishingConnector : ICloudServiceConnector, IDisposable
    {
        Guid PublishFile(string fullPath);
        Guid PublishFile(string fullPath, CreateFileFlags flags, Guid projectGuid);
        Guid PublishFile(string fileName, string fullPath, string fileDescription, CreateFileFlags flags, Guid projectGuid);
        void PublishFileAsync(string fileName, string fullPath, string fileDescription, CreateFileFlags flags, Guid projectGuid);
        Boolean DeletePublishedFile(Guid fileId);
        Stream GetPublishedFileStream(Guid fileId);
        Boolean SendInvite(Guid fileId, MailAddress emailAddress);
        Boolean AcceptInvite(Guid fileId, Guid inviteId);
        Boolean RemoveInvite(Guid fileId, Guid inviteId);
        List<IPersonalPublishingInvitee> GetInvitees(Guid fileId);
        List<IPersonalPublishingFileConsumer> GetConsumers(Guid fileId);
        Boolean RemoveFileAccess(Guid fileId, Guid userId);
    }
    /// <summary>
    /// <para>Defines the create file flags</para>
    /// </summary>
    public enum CreateFileFlags : ulong
    {
        /// <summary>
        /// No flag is specified
        /// </summary>
        NONE = 0x00000000,
        /// <summary>
        /// If a file with the same name already exists, then delete the existing file before creating the new file
        /// </summary>
        OVERWRITE_IF_EXISTS = 0x00000001
    };
    [ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IPersonalPublishingFileInfo
    {
        Guid Id { get; }
        string Name { get; }
        string Description { get; }
        Guid ProjectId { get; }
        int InviteCount { get; }
        int ConsumerCount { get; }
        Int64 Size { get; }
        DateTime DateCreated { get; }
        DateTime DateLastModified { get; }    
    }
    /// <summary>
    /// <para>Defines the type of transfer</para>
    /// </summary>
    public enum TransferTypeEnum
    {
        /// <summary>
        /// Download the file
        /// </summary>
        Download = 0,
        /// <summary>
        /// Upload the file
        /// </summary>
        Upload = 1,
    }
}
