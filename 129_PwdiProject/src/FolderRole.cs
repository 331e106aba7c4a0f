/*
 * Folder roles numbered 0 to 8 in declaration order, with Undefined as the zero default.
 */
using System.ComponentModel.DataAnnotations;

namespace PwdiProject
{
    public enum FolderRole
    {
        Undefined,
        WorkingFolder,
        PublishFolder,
        StandardsFolder,
        BackupFolder,
        ExternalContent,
        ETransmitFolder,
        FamilyPublishFolder,
        FamilySourceFolder,
    }
}
