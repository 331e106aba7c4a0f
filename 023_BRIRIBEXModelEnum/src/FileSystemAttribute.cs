/*
 * Names three file properties; None is 0, the enum's default value.
 */
using System;

namespace BRIRIBEX.Model.Enum
{
    public enum FileSystemAttribute
    {
        None,
        FileName,
        FileSize,
        UploadTime
    }
}
