using System;

namespace Bentley.Deliverables.Common
{
    /// <summary>
    /// An indexed list of documents found in the document storage.
    /// </summary>
    public interface IStorageDocuments
    {
        uint GetCount();

        int GetProjectId(uint index);

        string GetDocumentName(uint index);

        string GetDocumentFileName(uint index);

        Guid GetDocumentId(uint index);

        Guid GetPrimaryDocumentId(uint index);

        string GetVersionLabel(uint index);

        bool IsSatelliteMaster(uint index);

        bool IsSatelliteChild(uint index);

        DocumentLockedStatus GetLockedStatus(uint index);
    }

    /// <summary>
    /// Collects the relations (versions, references) of the documents that one import creates.
    /// </summary>
    public interface IRelationCollector
    {
    }
}
