/*
 * Pairs storage settings, namely a document service flag and a folder array, with an entity whose
 * Type is fixed.
 */
using BRIRIBEX.Model.Enum;

namespace BTSTypes.Objects
{
    public class ProjectShareStorageSettingsInfo
    {
        public bool IsDocumentServiceEnabled { get; set; }

        public StorageFolder[] Folders { get; set; }
    }

    public class ProjectShareStorageSettings : BtsEntity
    {
        public ProjectShareStorageSettingsInfo Settings { get; set; }

        /// <summary>
        /// This property is get-only with an initializer, and nothing else sets it, so every
        /// instance reports ProjectShare.
        /// </summary>
        public StorageType Type { get; } = StorageType.ProjectShare;
    }
}
