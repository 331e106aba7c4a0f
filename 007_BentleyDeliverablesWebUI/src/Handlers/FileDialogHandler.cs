using System.Collections.Generic;
using System.IO;
using System.Linq;
using Microsoft.Extensions.Logging;
using CefSharp;
using System;

namespace Bentley.Deliverables.WebUI.Handlers
{

    /// <summary>
    /// Handler for overide of the "Open file" dialog box
    /// </summary>
    public class FileDialogHandler : IDialogHandler
    {
        public FileDialogHandler(ILogger logger)
        {
            m_logger = logger;
        }

        public bool SetDownloadedDocumentsForNextInput(List<string> documentsPaths)
        {
            m_logger.LogTrace($"FileDialogHandler.SetDownloadedDocumentsForNextInput({documentsPaths})");
            m_downloadedDocumentsPaths = documentsPaths;
            return true;  //As we will always overrides the default Open File dialog, this will always return true...
        }

        public bool OnFileDialog(IWebBrowser chromiumWebBrowser, IBrowser browser, CefFileDialogMode mode, CefFileDialogFlags flags, string title, string defaultFilePath, List<string> acceptFilters, int selectedAcceptFilter, IFileDialogCallback callback)
        {
            m_logger.LogTrace($"FileDialogHandler.OnFileDialog, acceptFilters={acceptFilters}, documentPaths={m_downloadedDocumentsPaths}");
            //if stored documents paths list isn't null, we create a dialog box to return stored path, else we use the Default file dialog

            lock (m_logger)
            {
                if (m_downloadedDocumentsPaths != null)
                {

                    //Using acceptFilters to specify that we want to use a ProjectWise Handler, acceptFilters is a user controlled values so need to be compared with StringComparison.OrdinalIgnoreCase to ignore culture
                    if (acceptFilters.FindIndex(x => x.Equals(".ProjectWiseDocument", StringComparison.OrdinalIgnoreCase)) != -1)
                    {
                        var result = m_downloadedDocumentsPaths.Where(d => File.Exists(d)).Distinct().ToList();

                        m_logger.LogTrace($"FileDialogHandler.OnFileDialog, acceptFilters={acceptFilters}, documentPaths={m_downloadedDocumentsPaths}, existingFiles={result}");

                        callback.Continue(0, result);
                        m_downloadedDocumentsPaths = null;
                        return true;
                    }
                }
            }

            m_logger.LogInformation("Showing default file dialog.");

            return false;
        }

        private List<string> m_downloadedDocumentsPaths;
        private ILogger m_logger;
    }
}
