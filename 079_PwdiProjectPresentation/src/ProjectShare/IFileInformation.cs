/*
 * Describes a file's metadata, all exposed as strings except InstanceGuidId, which is a Guid.
 */
using System;

namespace PwdiProjectPresentation.ProjectShare
{
    public interface IFileInformation
    {
        string ModifiedTimeStamp { get; }
        string ModifiedBy { get; }
        string Path { get; }
        string AccessUrl { get; }
        string Name { get; }
        string Description { get; }
        string InstanceId { get; }

        Guid InstanceGuidId { get; }

    }
}
