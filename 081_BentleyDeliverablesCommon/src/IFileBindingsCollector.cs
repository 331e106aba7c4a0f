/*
 * Declares a collector that records file-to-document bindings, lists the collected document ids,
 * and ties a file to a version document.
 */
using System;
using Bentley.Deliverables.Common;

namespace Bentley.Deliverables.Common
{
    /// <summary>
    /// Collects operations for parallel remote download.
    /// </summary>
    [System.Security.SecuritySafeCritical]
    public interface IFileBindingsCollector
    {
        void AddBinding(Guid fileId, Guid documentId, Guid bindingId);

        Guid[] GetDocumentIds();

        void SetFileVersionId(Guid fileId, Guid versionDocumentId);
    }
}
