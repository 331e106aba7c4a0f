/*
 * Connects CefSharp's download events to the page's JavaScript and keeps one ActiveDownload for
 * each browser download id in a concurrent map. When the browser announces a download,
 * OnBeforeDownload stores its continue callback and asks the page's shouldShowDialog whether it
 * will decide. If the page declines, the call fails or the result is not a bool, StartDownload
 * continues with the browser's own save dialog. OnDownloadUpdated keeps the latest progress
 * callback, sends each update to the page and opens the file on completion when asked to. The page
 * then drives pause, resume, cancel, open and cleanup through the public methods, and most reads
 * and writes of an entry's fields are made under a lock on that entry.
 */
using System;
using System.Diagnostics; //Process.Start
using CefSharp;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using System.IO;
using Bentley.Deliverables.WebUI.JSHelpers;
using System.Diagnostics.CodeAnalysis;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Linq;
using System.Threading.Tasks;

namespace Bentley.Deliverables.WebUI.Downloads.FileDownload
{
    /// <summary>
    /// Used to handle the CefSharp download operations
    /// </summary>
    [SuppressMessage("Microsoft.Performance", "CA1812")]
    internal class FileDownloadHandler : IDownloadHandler, IFileDownloads, IDisposable
    {
        /// <summary>
        /// The name used to expose this object in the web window
        /// </summary>
        public const string ExposedJSObjectName = "fileDownloadCallbacks";

        private readonly ILogger m_logger;
        /// <summary>
        /// Runs scripts in the page; used both to ask shouldShowDialog and to push each download
        /// update.
        /// </summary>
        private readonly JavascriptSafeExecutor m_jsExecutor;

        /// <summary>
        /// Hands out Guid ids for folders and files and removes them again by id; temporary folders
        /// and deleted files both go through it.
        /// </summary>
        private readonly IDocumentDownloadPathStorage m_documentDownloadPathStorage;
        /// <summary>
        /// Keep track of the current downloads in this session
        /// </summary>
        private readonly IDictionary<int, ActiveDownload> m_activeDownloads = new ConcurrentDictionary<int, ActiveDownload>();
        /// <summary>
        /// Each temporary download gets a new Guid-named folder under this subfolder of the user's
        /// temp path.
        /// </summary>
        private const string c_downloadTempSubdir = "pwdmDownloads";
        private bool m_disposedValue;

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="javascriptSafeExecutor">Used to call js functions from c#</param>
        /// <param name="documentDownloadPathStorage"></param>
        /// <param name="logger"></param>
        public FileDownloadHandler(JavascriptSafeExecutor javascriptSafeExecutor, IDocumentDownloadPathStorage documentDownloadPathStorage, ILogger logger)
        {
            m_logger = logger;
            m_jsExecutor = javascriptSafeExecutor;
            m_documentDownloadPathStorage = documentDownloadPathStorage;
        }

        /// <summary>
        /// Called by fileDownloadCallbacks.startBrowserDownload
        /// </summary>
        /// <param name="downloadItem"></param>
        /// <param name="callback"></param>
        public void OnBeforeDownload(IWebBrowser chromiumWebBrowser, IBrowser browser, DownloadItem downloadItem, IBeforeDownloadCallback callback)
        {
	        m_logger.LogTrace($"{nameof(OnBeforeDownload)}({downloadItem.Id}, '{downloadItem.SuggestedFileName}')");

#pragma warning disable RCS1192
            // The entry already exists when OnDownloadUpdated reported this id first; it is then
            // updated, not replaced, so its progress callback is kept.
            if (m_activeDownloads.TryGetValue(downloadItem.Id, out ActiveDownload dl))
#pragma warning restore RCS1192
            {
                lock (dl)
                {
                    dl.BeforeDownloadContinue = callback;
                    dl.SuggestedFileName = downloadItem.SuggestedFileName;
                    dl.Status = ActiveDownloadStatus.WaitingForLocation;
                }
            }
            else
            {
                m_logger.LogWarning($"{nameof(OnBeforeDownload)}({downloadItem.Id}) - Not found in map");
                dl = new ActiveDownload
                {
                    BeforeDownloadContinue = callback,
                    SuggestedFileName = downloadItem.SuggestedFileName,
                    Status = ActiveDownloadStatus.WaitingForLocation
                };
                // Adding an id that is already present throws, as IDictionary.Add does on a
                // ConcurrentDictionary.
                m_activeDownloads.Add(downloadItem.Id, dl);
            }

            // The page is asked on a pool thread so this browser callback returns at once; nothing
            // continues the download until StartDownload calls the stored callback.
            _ = Task.Run(async () =>
            {
                m_logger.LogTrace($"{nameof(OnBeforeDownload)}({downloadItem.Id}) - Calling JS");
                FileDownloadItemJs itemForJs;
                lock (dl)
                {
                    // The snapshot is taken under the lock so the JSON holds one consistent set of
                    // fields.
                    itemForJs = new FileDownloadItemJs(downloadItem, dl);
                }
                // Single quotes in the JSON are escaped because it is passed inside a
                // single-quoted JavaScript string; the guard skips the call when the page has no
                // shouldShowDialog function, and the evaluation has a one-second limit.
                var response = await m_jsExecutor.EvaluateJsAsync($@"
                if (typeof {ExposedJSObjectName} === 'object' && typeof {ExposedJSObjectName}.shouldShowDialog === 'function') {{
                    {ExposedJSObjectName}.shouldShowDialog('{JsonConvert.SerializeObject(itemForJs).Replace("'", "\\'")}');
                }}", TimeSpan.FromSeconds(1)).ConfigureAwait(false);
                // Any failed evaluation falls back to the default save flow, so the download is
                // not left waiting for an answer that never comes.
                if (!response.Success)
                {
                    m_logger.LogInformation($"{nameof(OnBeforeDownload)}({downloadItem.Id}) - Failed - {response.Message}");
                    StartDownload(JsShouldShowDialogResult.DownloadDefault, downloadItem.Id);
                    return;
                }

                switch (response.Result)
                {
                    // true means the page will call StartDownload itself later; false means it
                    // declines and the default flow runs here.
                    case bool handledByJs: //js code will control any actions taken from this point forward
                        m_logger.LogTrace($"{nameof(OnBeforeDownload)}({downloadItem.Id}) - JS - {response.Result}");
                        if (!handledByJs) //not handled by js, so let's continue the stardard way
                        {
                            StartDownload(JsShouldShowDialogResult.DownloadDefault, downloadItem.Id);
                        }
                        break;
                    // Any non-bool result, such as the undefined value left when the guard skips
                    // the call, also falls back to the default flow.
                    default:
                        StartDownload(JsShouldShowDialogResult.DownloadDefault, downloadItem.Id);
                        m_logger.LogWarning($"{nameof(OnBeforeDownload)}({downloadItem.Id}) - JS unknown result - {response.Result}");
                        break;
                }
            }).ConfigureAwait(false);
        }

        /// <summary>
        /// Called by fileDownloadCallbacks when download is updated
        /// </summary>
        /// <param name="chromiumWebBrowser"></param>
        /// <param name="browser"></param>
        /// <param name="downloadItem"></param>
        /// <param name="callback"></param>
        public void OnDownloadUpdated(IWebBrowser chromiumWebBrowser, IBrowser browser, DownloadItem downloadItem, IDownloadItemCallback callback)
        {
            m_logger.LogTrace($"{nameof(StartDownload)}(){downloadItem.Id}," +
                $@"
Complete={downloadItem.IsComplete},
PercentComplete={downloadItem.PercentComplete},
ReceivedBytes={downloadItem.ReceivedBytes},
TotalBytes={downloadItem.TotalBytes},
FullPath={downloadItem.FullPath},
OriginalUrl={downloadItem.OriginalUrl}");

            if(m_activeDownloads.TryGetValue(downloadItem.Id, out ActiveDownload dl))
            {
                // The entry leaves the map, but dl still refers to it, so this update is still
                // sent to the page with the entry's state.
                if (downloadItem.IsCancelled)
                {
                    //done with this activity, let's remove the associated data
                    m_activeDownloads.Remove(downloadItem.Id);
                    //do NOT call callback.Cancel here because if the user cancels the file download, it will always break the session.
                }

                // On completion the progress callback is disposed and cleared, so
                // UpdateFileDownload returns false from then on; the file is opened outside the
                // lock when OpenAfterDownload set RunOnDownload earlier.
                if (downloadItem.IsComplete)
                {
                    string fileToOpen = null;
                    lock (dl)
                    {
                        dl.Status = ActiveDownloadStatus.Finished;
                        dl.DownloadedFileLocation = downloadItem.FullPath;
                        dl.DownloadCallback?.Dispose();
                        dl.DownloadCallback = null;
                        if (dl.RunOnDownload)
                        {
                            fileToOpen = dl.DownloadedFileLocation;
                        }
                    }
                    if (fileToOpen != null)
                    {
                        OpenWithDefaultProgram(fileToOpen);
                    }
                }
                else //not complete or cancelled
                {
                    // Each update brings the callback to use for the next pause, resume or cancel,
                    // so only the latest is kept.
                    lock (dl)
                    {
                        dl.DownloadCallback = callback;
                    }
                }
            }
            else 
            {
                // An update for an unknown id creates an entry unless it is already cancelled; in
                // that case dl stays null and the page gets the item without any entry state.
                if(!downloadItem.IsCancelled)
                {
                    dl = new ActiveDownload{
                        DownloadCallback = callback,
                        Status = ActiveDownloadStatus.WaitingForLocation,
                    };
                    m_activeDownloads.Add(downloadItem.Id, dl);
                }
            }
            FileDownloadItemJs itemForJs;
            if(dl == null)
            {
                itemForJs = new FileDownloadItemJs(downloadItem, null);
            }
            else
            {
                lock (dl)
                {
                    itemForJs = new FileDownloadItemJs(downloadItem, dl);
                }
            }
            // The task is discarded, so this browser callback does not wait for the script.
            _ = m_jsExecutor.ExecuteJsAsync($"{ExposedJSObjectName}.onDownloadUpdated",
                JsonConvert.SerializeObject(itemForJs));
        }

        /// <summary>
        /// Called from js on user prompt
        /// </summary>
        /// <param name="downloadType"></param>
        /// <param name="downloadId"></param>
        /// <returns></returns>
        public bool StartDownload(JsShouldShowDialogResult downloadType, int downloadId)
        {
            m_logger.LogTrace($"{nameof(StartDownload)}({downloadType}, {downloadId})");

            //js ajax call asks "if this is the file user is interested in?"
            if (m_activeDownloads.TryGetValue(downloadId, out ActiveDownload dl))
            {
                bool callbackDisposed;
                lock (dl)
                {
                    // Despite its name, the flag is true when a continue callback exists and is
                    // not yet disposed; false means there is nothing to continue with.
                    callbackDisposed = dl.BeforeDownloadContinue != null && !dl.BeforeDownloadContinue.IsDisposed;
                }
                if (!callbackDisposed)
                {
                    m_logger.LogWarning($"{nameof(StartDownload)}({downloadType}, {downloadId}) - callback disposed");
                    // Returning false leaves the download waiting, because nothing calls its
                    // continue callback.
                    return false;
                }
                else if (downloadType == JsShouldShowDialogResult.DownloadToTemp)
                {

                    // A new Guid folder per download keeps files with the same suggested name
                    // apart.
                    string dir = Path.Combine(Path.GetTempPath(), c_downloadTempSubdir, Guid.NewGuid().ToString());
                    Directory.CreateDirectory(dir);
                    var dirId = m_documentDownloadPathStorage.AddDirectory(dir);
                    m_logger.LogTrace($"{nameof(StartDownload)}({downloadType}, {downloadId}) - Created temp dir {dir}");
                    // GetFileName drops any directory part of the suggested name, and the check
                    // below refuses whatever still resolves outside dir: for "..", the full path
                    // becomes the pwdmDownloads folder itself, whose parent is not dir; an empty
                    // name resolves to dir itself and is refused the same way.
                    string fileName = Path.GetFileName(dl.SuggestedFileName);
                    string filePath = Path.GetFullPath(Path.Combine(dir, fileName ?? string.Empty));
                    if (!string.Equals(Path.GetDirectoryName(filePath), Path.GetFullPath(dir), StringComparison.OrdinalIgnoreCase))
                    {
                        m_logger.LogWarning($"{nameof(StartDownload)}({downloadType}, {downloadId}) - invalid file name '{dl.SuggestedFileName}'");
                        return false;
                    }
                    IBeforeDownloadCallback download;
                    lock (dl)
                    {
                        dl.DownloadedFolderId = dirId;
                        download = dl.BeforeDownloadContinue;
                    }
                    // With showDialog false, the browser saves straight to filePath without asking
                    // the user.
                    download.Continue(filePath, false);
                }
                else
                {
                    // Any other type, DownloadDefault included, continues with no path and
                    // showDialog true, so the browser asks the user where to save.
                    lock (dl)
                    {
                        dl.BeforeDownloadContinue.Continue(null, true);
                    }
                }
                lock (dl)
                {
                    // Reached only after a continue call; downloads refused above return false and
                    // keep WaitingForLocation.
                    dl.Status = ActiveDownloadStatus.Downloading;
                }
                return true;
            }
            else
            {
                m_logger.LogWarning($"{nameof(StartDownload)}({downloadType}, {downloadId}) - download not found");
                return false;
            }
        }

        /// <summary>
        /// Called from js to update a download
        /// </summary>
        /// <param name="updateType"></param>
        /// <param name="downloadId"></param>
        /// <returns></returns>
        public bool UpdateFileDownload(FileDownloadUpdateType updateType, int downloadId)
        {
            m_logger.LogTrace($"{nameof(UpdateFileDownload)}({updateType}, {downloadId})");

            if (m_activeDownloads.TryGetValue(downloadId, out ActiveDownload dl))
            {
                bool callbackDisposed;
                lock (dl)
                {
                    // As in StartDownload, the flag is true only when the progress callback is set
                    // and not yet disposed.
                    callbackDisposed = dl.DownloadCallback != null && !dl.DownloadCallback.IsDisposed;
                }
                if (!callbackDisposed)
                {
                    m_logger.LogWarning($"{nameof(UpdateFileDownload)}({updateType}, {downloadId}) - Callback disposed");
                    return false;
                }
                IDownloadItemCallback downloadCallback;
                lock (dl)
                {
                    // The callback is copied to a local so the CefSharp calls below run outside
                    // the lock.
                    downloadCallback = dl.DownloadCallback;
                }
             
                switch (updateType)
                {
                    case FileDownloadUpdateType.Resume:
                        lock (dl)
                        {
                            dl.IsPaused = false;
                        }
                        downloadCallback.Resume();
                        return true;
                    case FileDownloadUpdateType.Pause:
                        lock (dl)
                        {
                            dl.IsPaused = true;
                        }
                        downloadCallback.Pause();
                        return true;
                    case FileDownloadUpdateType.Cancel:
                        lock (dl)
                        {
                            // This only marks the entry; it stays in the map until
                            // OnDownloadUpdated reports the cancellation or a cleanup removes it.
                            dl.Status = ActiveDownloadStatus.Cancelled;
                        }
                        downloadCallback.Cancel();
                        return true;
                    default:
                        m_logger.LogWarning($"{nameof(UpdateFileDownload)}({updateType}, {downloadId}) - Unknown type");
                        return false;
                }
            }
            else
            {
                m_logger.LogWarning($"{nameof(UpdateFileDownload)}({updateType}, {downloadId}) - Download not found");
                return false;
            }
        }

        /// <summary>
        /// Called from js when user wants or does not want to open the download after 
        /// </summary>
        /// <param name="downloadId"></param>
        /// <param name="openAfterDownload"></param>
        /// <returns></returns>
        public bool OpenAfterDownload(int downloadId, bool openAfterDownload)
        {
            m_logger.LogTrace($"{nameof(OpenAfterDownload)}({downloadId}, {openAfterDownload})");

            if (m_activeDownloads.TryGetValue(downloadId, out ActiveDownload dl))
            {
                string fileLocation;
                lock (dl)
                {
                    // The flag and the location are handled under the same lock that
                    // OnDownloadUpdated uses at completion, so exactly one side opens the file:
                    // here if the file already exists, otherwise when the download completes.
                    dl.RunOnDownload = openAfterDownload;
                    fileLocation = dl.DownloadedFileLocation;
                }
                if (openAfterDownload && fileLocation != null)
                {
                    OpenWithDefaultProgram(fileLocation);
                }
                return true;
            }
            else
            {
                m_logger.LogWarning($"{nameof(OpenAfterDownload)}({downloadId}, {openAfterDownload}) - Download not found");
                return false;
            }
        }

        /// <summary>
        /// Called from js to clear/remove/delete the downloads in this session
        /// </summary>
        /// <param name="downloadId"></param>
        /// <param name="deleteFiles"></param>
        /// <returns></returns>
        public bool CleanupDownload(int? downloadId, bool deleteFiles)
        {
            m_logger.LogTrace($"{nameof(CleanupDownload)}({downloadId})");

            if (downloadId.HasValue)
            {
                return CleanupSingleDownload(downloadId.Value, deleteFiles);
            }
            else
            {
                // The keys are copied first because entries are removed during the loop; ToList
                // runs every cleanup, and the result is true if at least one entry was cleaned,
                // false for an empty map.
                return m_activeDownloads.Keys.ToList().Select(id => CleanupSingleDownload(id, deleteFiles)).ToList().Any(v => v);
            }
        }

        /// <summary>
        /// Removes a single file from this object's list
        /// </summary>
        /// <param name="downloadId"></param>
        /// <param name="deleteFiles"></param>
        /// <returns></returns>
        public bool CleanupSingleDownload(int downloadId, bool deleteFiles)
        {
            m_logger.LogTrace($"{nameof(CleanupSingleDownload)}({downloadId})");

            //remove single item from list
            //optionally delete the file from the file system
            if (m_activeDownloads.TryGetValue(downloadId, out ActiveDownload dl))
            {
                // Cancels first and ignores the result, so a finished download whose callback was
                // cleared is still cleaned up.
                UpdateFileDownload(FileDownloadUpdateType.Cancel, downloadId);

                if (deleteFiles)
                {
                    string fileLocation;
                    lock (dl)
                    {
                        fileLocation = dl.DownloadedFileLocation;
                    }
                    // The storage deletes only by id, so the file is registered to get an id and
                    // removed at once.
                    var id = m_documentDownloadPathStorage.AddFile(fileLocation);
                    //This is ok, because it only looks the file up by guid, and bc. it is stored here, we trust it.
                    m_documentDownloadPathStorage.RemoveFile(id);
                    Guid dId;
                    lock (dl)
                    {
                        dId = dl.DownloadedFolderId;
                    }
                    // Guid.Empty means no temporary folder was created for this download.
                    if (dId != Guid.Empty)
                    {
                        m_documentDownloadPathStorage.RemoveDirectory(dId);
                    }
                }
                // Removed before disposal, so later lookups no longer find the entry.
                m_activeDownloads.Remove(downloadId);
                lock (dl)
                {
                    dl.Dispose();
                }
                return true;
            }
            else
            {
                m_logger.LogWarning($"{nameof(CleanupSingleDownload)}({downloadId}) - download not found");
                return false;
            }
        }

        /// <summary>
        /// Returns the downloads to the caller
        /// </summary>
        /// <returns></returns>
        public IDictionary<int, ActiveDownload> GetAllActiveDownloads()
        {
            // Returns the live map, not a copy, so callers see later additions and removals.
            return m_activeDownloads;
        }

        /// <summary>
        /// Called from js to run the file in its associated program.
        /// </summary>
        /// <param name="path"></param>
        public static void OpenWithDefaultProgram(string path)
        {
            // The path is passed to explorer in quotes, and explorer opens it with the program
            // associated with its file type.
            Process fileopener = new Process
            {
                StartInfo = { FileName = "explorer", Arguments = "\"" + path + "\"" }
            };
            fileopener.Start();
        }

        #region IDisposable Support

        protected virtual void Dispose(bool disposing)
        {
            if (!m_disposedValue)
            {
                if (disposing)
                {
                    // Each entry is disposed under its own lock but left in the map.
                    foreach (var item in m_activeDownloads)
                    {
                        lock (item.Value)
                        {
                            item.Value.Dispose();
                        }
                    }
                }

                m_disposedValue = true;
            }
        }

        public void Dispose()
        {
            // Do not change this code. Put cleanup code in 'Dispose(bool disposing)' method
            Dispose(disposing: true);
            GC.SuppressFinalize(this);
        }

        #endregion
    }
}
