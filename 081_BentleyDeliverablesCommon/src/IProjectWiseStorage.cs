using System;
using System.Collections.Generic;

namespace Bentley.Deliverables.Common
{
    /// <summary>
    /// The actions on the document management system's projects and documents that the storage needs.
    /// </summary>
    internal interface IProjectWiseStorage
    {
        IDocumentAttributeSheet CreateAttributeSheet(int tableId, int attributeId, string fileName);

        IProjectWiseDocumentList FindDocumentList();

        int GetProjectEnvironmentId(int projectId);

        EnvironmentInfo SelectEnvironment(int environmentId);

        IEnumerable<DocumentPrimaryRevision> SelectCurrentRevisionIds(List<Guid> documentIds);
    }

    /// <summary>The document list of the client's window: shows a folder and selects documents in it.</summary>
    internal interface IProjectWiseDocumentList
    {
        bool LocateFolder(Guid projectId);

        bool SelectDocument(IDocumentForDisplay document);
    }
}
