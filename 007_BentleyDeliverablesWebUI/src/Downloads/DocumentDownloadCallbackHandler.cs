/*
 * Forwards the progress of a single document download to the page's JavaScript. Each of the three
 * callbacks first logs its arguments at trace level. It then packs the document id and one result
 * field into a DownloadDocumentProgress, serializes that to JSON and passes it to a method of the
 * same name on the pwePluginDocumentDownloadHandler script object. Id is passed with every call so
 * the page can tell which handler a message came from.
 */
using System;
using Bentley.Deliverables.WebUI.ErrorHandling;
using Bentley.Deliverables.WebUI.JSCommunicationData.Progress;
using Bentley.Deliverables.WebUI.JSHelpers;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;

namespace Bentley.Deliverables.WebUI.Downloads
{
    public class DocumentDownloadCallbackHandler : IDocumentDownloadCallbackHandler
    {
        private readonly IJavascriptSafeExecutor m_jsExecutor;
        private readonly ILogger m_logger;
        
        /// <summary>
        /// Handler identifier, passed as the first argument on every script call.
        /// </summary>
        public string Id { get; }

        public DocumentDownloadCallbackHandler(string id, ILogger logger, IJavascriptSafeExecutor jsExecutor)
        {
            Id = id;
            m_jsExecutor = jsExecutor;
            m_logger = logger;
        }

        /// <summary>
        /// Builds the script method path from the given name. The asynchronous execution is not
        /// awaited, so each callback returns before the script has run.
        /// </summary>
        private void ExecuteJs(string method, string serializedData)
        {
            m_jsExecutor.ExecuteJsAsync($@"pwePluginDocumentDownloadHandler.{method}", Id, serializedData);
        }

        public void OnDocumentDownloadError(Guid documentId, ErrorForJs err)
        {
            m_logger.LogTrace($@"DocumentDownloadCallbackHandler.OnDocumentDownloadError({documentId}, {JsonConvert.SerializeObject(err)})");
            // Only DocumentId and Error are set, so the page can tell this message apart by its
            // non-null Error.
            string progressData = JsonConvert.SerializeObject(new DownloadDocumentProgress
            {
                DocumentId = documentId,
                Error = err,
            });

            ExecuteJs("onDocumentDownloadError", progressData);
        }

        public void OnDocumentDownloadProgress(Guid documentId, int percentage)
        {
            m_logger.LogTrace($@"CallbackToJSHandler.OnDocumentDownloadProgress({documentId}, {percentage})");
            string progressData = JsonConvert.SerializeObject(new DownloadDocumentProgress
            {
                DocumentId = documentId,
                Percentage = percentage
            });

            ExecuteJs("onDocumentDownloadProgress", progressData);
        }

        public void OnDocumentDownloadComplete(Guid documentId, Guid documentPathId)
        {
            m_logger.LogTrace($@"CallbackToJSHandler.OnDocumentDownloadComplete({documentId}, {documentPathId})");
            // DocumentPathId is the id under which the finished file's location was recorded; the
            // page sends it back to find or release that path.
            string progressData = JsonConvert.SerializeObject(new DownloadDocumentProgress
            {
                DocumentId = documentId,
                DocumentPathId = documentPathId
            });

            ExecuteJs("onDocumentDownloadComplete", progressData);
        }
    }
}
