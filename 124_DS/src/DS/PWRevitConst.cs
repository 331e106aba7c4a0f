/*
 * Holds a fixed Guid plus file-name suffix and extension strings, along with an integer property
 * identifier.
 */
using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;

namespace DS
{
    internal  class PWRevitConst
    {
        static public Guid PWRevitGUID = new Guid("62A7A9FD-608B-4ae0-B09D-88F75B9DF5DA");

        public const string BackupSuffix = "_backup";
        public const string LogExt = ".slog";
        public const string LocalRefinfoExt = ".refinfo.xml";
        public const int MappedDriveProperty = 1;
        public const string SuffixDelimeter = "_";
    }
}
