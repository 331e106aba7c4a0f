/*
 * A storage path and naming macro for one package type; instances are held in
 * DesignIntegrationStorageSettingsInfo.Folders.
 */
using BRIRIBEX.Model.Enum;

namespace BTSTypes.Objects
{
    public class StorageFolder
    {
        public PackageType PackageType { get; set; }
        public string Path { get; set; }
        public StorageFolderNameMacro NameMacro { get; set; }
    }
}
