/*
 * Plain settings payload: connection and document-service flags plus StorageFolder entries keyed
 * by package type.
 */
namespace BTSTypes.Objects
{
    public class DesignIntegrationStorageSettingsInfo
    {
        public bool IsConnected { get; set; }
        public bool IsDocumentServiceEnabled { get; set; }
        public StorageFolder[] Folders { get; set; }
    }
}
