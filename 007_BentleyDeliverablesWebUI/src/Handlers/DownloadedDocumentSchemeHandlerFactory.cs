/*
 * Serves files that are downloaded to local paths through a custom scheme, so the page can load
 * them by document Guid. Create pulls the Guid from the request path, looks up its local path in
 * the shared download storage and streams that file. Every other outcome becomes a 404 with a
 * message. Every response passes through AddCorsHeader, so the page can fetch it from other
 * origins.
 */
using System;
using System.IO;
using System.Net;
using Bentley.Deliverables.WebUI.Downloads;
using CefSharp;
using Microsoft.Extensions.Logging;

namespace Bentley.Deliverables.WebUI.Handlers
{

    class DownloadedDocumentSchemeHandlerFactory : ISchemeHandlerFactory, IDownloadedDocumentSchemeHandlerFactory
    {
        public DownloadedDocumentSchemeHandlerFactory(IDocumentDownloadPathStorage docStorage, ILogger logger)
        {
            m_logger = logger;
            m_documentStorage = docStorage;
        }

        public IResourceHandler Create(IBrowser browser, IFrame frame, string schemeName, IRequest request)
        {
            m_logger.LogTrace("DownloadedDocumentSchemeHandlerFactory.Create(" + request.Url + ")");
            var uri = new Uri(request.Url);
            // Every slash is removed, so a path of "/<guid>" yields the bare Guid text for
            // parsing. A path with extra segments merges them into one string that fails to parse.
            var key = uri.AbsolutePath.Replace("/", "");
            
            if (Guid.TryParse(key, out Guid docGuid) && m_documentStorage.TempFileList.TryGetValue(docGuid, out string filePath))
            {
                if (!File.Exists(filePath))
                {
                    m_logger.LogWarning($"DownloadedDocumentSchemeHandlerFactory.Create({request.Url}) - {docGuid} - {filePath} Doesn't exist");
                    // A Guid that is listed but whose file is missing returns 404, the same status
                    // as an unknown document, with a different message.
                    return AddCorsHeader(ResourceHandler.ForErrorMessage("File not found", HttpStatusCode.NotFound));
                }
                try
                {
                    var mimeType = ResourceHandler.GetMimeType(Path.GetExtension(filePath));
                    var fileInfo = new FileInfo(filePath);
                    // File responses also get range, length and no-store headers, because fileInfo
                    // is passed here.
                    return AddCorsHeader(ResourceHandler.FromFilePath(filePath, mimeType, true), fileInfo);
                }
                catch(Exception e)
                {
                    m_logger.LogError($"DownloadedDocumentSchemeHandlerFactory.Create({request.Url}) - {docGuid} - {filePath} Exception when loading {e}");
                    // The full exception text is returned to the page as the 404 body.
                    return AddCorsHeader(ResourceHandler.ForErrorMessage(e.ToString(), HttpStatusCode.NotFound));
                }
            }
            m_logger.LogWarning("DownloadedDocumentSchemeHandlerFactory.Create(" + request.Url + ") - " + key + " - Document is not downloading");
            return AddCorsHeader(ResourceHandler.ForErrorMessage("Document is not downloading", HttpStatusCode.NotFound));
        }

        public string SchemeName { get { return "PwePlugin"; } }
        public string DomainName { get { return "DownloadedDocument"; } }

        private IResourceHandler AddCorsHeader(IResourceHandler iHandler, FileInfo fileInfo = null)
        {
            //Add CORS to allow Kite to load in https sites
            //See : https://en.wikipedia.org/wiki/Cross-origin_resource_sharing
            var resourceHandler = (ResourceHandler)iHandler;

            if (resourceHandler != null)
            {
                if (fileInfo != null)
                {
                    resourceHandler.Headers.Add("Accept-Ranges", "bytes");
                    resourceHandler.Headers.Add("Content-Length", $"{fileInfo.Length}");
                    // no-store keeps the browser from caching the file, so a reload reads the
                    // local file again.
                    resourceHandler.Headers.Add("Cache-Control", "no-store");
                }
                // The wildcard origin is added to every response, error pages included.
                resourceHandler.Headers.Add("Access-Control-Allow-Origin", "*");
            }
            return iHandler;
        }

        private readonly ILogger m_logger;
        private readonly IDocumentDownloadPathStorage m_documentStorage;
    }

}
