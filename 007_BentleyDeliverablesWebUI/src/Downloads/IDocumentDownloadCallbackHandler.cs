using System;
using Bentley.Deliverables.WebUI.ErrorHandling;

namespace Bentley.Deliverables.WebUI.Downloads
{
    /// <summary>Combined interface to handle document scheme requests and related callbacks to JavaScript.</summary>
    public interface IDocumentDownloadCallbackHandler
    {
        void OnDocumentDownloadError(Guid documentId, ErrorForJs err);
        void OnDocumentDownloadProgress(Guid documentId, int percentage);
        void OnDocumentDownloadComplete(Guid documentId, Guid documentPathId);
    }
}
