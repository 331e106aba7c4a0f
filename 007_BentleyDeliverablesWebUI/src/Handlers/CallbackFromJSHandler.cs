/*
 * Serves as the bridge that JavaScript in the embedded CefSharp browser calls into. Each public
 * method takes plain strings, numbers or JSON, parses them, and passes the work to the native
 * callback handler, document property readers, the OIDC login, the download managers or the
 * browser host. Results go back as JSON strings or booleans. Most native calls run inside a
 * session from ActivateSession that lives only for the call. Imports run on their own thread, and
 * ResumeImport and CancelImport find them by id in a locked dictionary. Document downloads keep
 * one processor per processorId until the handler is disposed, and errors are recorded under the
 * id last passed to ErrorHandlerSetActiveId.
 */
using Bentley.Deliverables.Common;
using Bentley.Deliverables.Controller;
using Bentley.Deliverables.Gateway;
using Bentley.Deliverables.Login;
using Bentley.Deliverables.Storage;
using Bentley.Deliverables.WebUI.Downloads;
using Bentley.Deliverables.WebUI.Downloads.FileDownload;
using Bentley.Deliverables.WebUI.Dialogs;
using Bentley.Deliverables.WebUI.ErrorHandling;
using Bentley.Deliverables.WebUI.JSCommunicationData.CallbackFromJS;
using Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal;
using Bentley.Deliverables.WebUI.PWCallbacks;
using CefSharp;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Interop;

namespace Bentley.Deliverables.WebUI.Handlers
{
    // NOTE: Do not change the signatures of the functions in this class here without
    // changing the corresponding properties passed to browser.RegisterAsyncJsObject
    public class CallbackFromJSHandler : IDisposable
    {
        /// <summary>
        /// Because this is a const, code in other assemblies that reads it compiles the value in
        /// and keeps the old value until it is rebuilt.
        /// </summary>
        public const string ExposedJSObjectName = "pwePluginIntegrationCallbacksForJS";

        /// <summary>
        /// Maps an import callback's Id to the progress control and callback of a running import.
        /// The import thread writes to it and the JavaScript-facing threads read it, so every
        /// access locks on the dictionary itself.
        /// </summary>
        private readonly IDictionary<string, ImportContext> m_importContext = new Dictionary<string, ImportContext>();
        private readonly IFileDownloads m_fileDownloads;
        private readonly IDocumentDownloadPathStorage m_documentDownloadPathStorage;
        private readonly OidcLogin m_oidcLogin;
        private readonly EmbeddedBrowserWindow m_parentWindow;
        private readonly IJavascriptSafeExecutor m_jsExecutor;
        private readonly NavigationDataForPortal m_navData;
        private readonly FileDialogHandler m_fileDialogHandler;
        private readonly CallbackToJSHandler m_callbackToJs;
        private readonly ILogger m_logger;
        private readonly ISessionManager m_sessionManager;
        /// <summary>
        /// Created here and shared with m_pwExceptionHandler, so errors recorded by the handler can
        /// be read back through ErrorHandlerGetErrorsById and cleared through
        /// ErrorHandlerClearErrorsForId.
        /// </summary>
        private readonly ErrorStore m_errorStore = new ErrorStore();

        /// <summary>
        /// Wraps most of the document and download calls. Each wrapped call is given the method
        /// name and the current error handler id.
        /// </summary>
        private readonly PwExceptionHandler m_pwExceptionHandler;
        /// <summary>
        /// Passed in by the creator. CloseDialog and ReloadPage set canBrowserClose to CanClose on
        /// it, and nothing in this class sets it back.
        /// </summary>
        private BrowserDialogState m_currentBrowserDialogState;

        // The dictionary key is for the processorId
        private readonly IDictionary<string, IDocumentDownloadProcessor> m_ongoingDownloads = new Dictionary<string, IDocumentDownloadProcessor>();
        /// <summary>
        /// Holds null until ErrorHandlerSetActiveId is called. Its value at the moment of a call is
        /// passed to the exception handler with that call.
        /// </summary>
        private string m_currentErrorHandlerId;

        /// <summary>
        /// Only stores the injected services. It builds the exception handler itself so that the
        /// handler writes into this instance's own error store.
        /// </summary>
        internal CallbackFromJSHandler(ILogger logger, OidcLogin oidcLogin, EmbeddedBrowserWindow parentWindow, NavigationDataForPortal navData, FileDialogHandler fileDialogHandler, CallbackToJSHandler callbacksToJs, ISessionManager sessionManager, IJavascriptSafeExecutor jsExecutor, IDocumentDownloadPathStorage documentDownloadPathStorage, BrowserDialogState browserDialogState, IFileDownloads fileDownloads)
        {
            m_fileDownloads = fileDownloads;
            m_documentDownloadPathStorage = documentDownloadPathStorage;
            m_oidcLogin = oidcLogin;
            m_parentWindow = parentWindow;
            m_jsExecutor = jsExecutor;
            m_navData = navData;
            m_fileDialogHandler = fileDialogHandler;
            m_callbackToJs = callbacksToJs;
            m_logger = logger;
            m_sessionManager = sessionManager;
            m_pwExceptionHandler = new PwExceptionHandler(logger, m_errorStore);
            m_currentBrowserDialogState = browserDialogState;
        }

        /// <summary>
        /// Logs at Trace level only, so these entry logs show up only when trace logging is
        /// enabled.
        /// </summary>
        private void LogMethodStart(string logText)
        {
            m_logger.Log(LogLevel.Trace, logText);
        }

        /// <summary>
        /// The session is opened before the id is parsed. An unparsable id therefore still
        /// activates and disposes a session, and then returns false without calling the native
        /// handler.
        /// </summary>
        public bool SelectDocument(string pwDocumentIdStr)
        {
            LogMethodStart(nameof(CallbackFromJSHandler) + "." + nameof(SelectDocument));
            using (var session = ActivateSession())
            {
                if (!Guid.TryParse(pwDocumentIdStr, out var guid))
                {
                    return false;
                }
                return NativeCallbackHandler.CallbackHandler.SelectDocument(session, guid);
            }
        }

        public bool ShowFolderContents(string pwProjectIdStr, string attachmentsSerialized, bool highlightDocuments)
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.{nameof(ShowFolderContents)}({pwProjectIdStr}, {highlightDocuments})");
            // A null or empty string leaves attachments null, and the next statement turns that
            // into an empty array, so no project call is made for attachments.
            var attachments = !string.IsNullOrEmpty(attachmentsSerialized)
                ? JsonConvert.DeserializeObject<IEnumerable<PackageAttachment>>(attachmentsSerialized)
                : null;
            // Keeps the document ids of attachments whose bindings parse to a valid id, without
            // removing duplicates. For example, three attachments with one invalid binding give
            // two ids.
            var uniqueDocGuids = (attachments ?? Array.Empty<PackageAttachment>())
                .Select(a => CloudImportFileInfo.ExtractBindingId(a.Bindings))
                .Where(binding => binding.IsValid)
                .Select(x => x.DocumentId)
                .ToArray();
            using (var session = ActivateSession())
            {
                // The project id is checked only after the attachments were deserialized.
                // Malformed attachment JSON therefore throws before this check can return false.
                if (!Guid.TryParse(pwProjectIdStr, out var projectId))
                {
                    return false;
                }
                return NativeCallbackHandler.CallbackHandler.ShowFolderContents(session, projectId, uniqueDocGuids, highlightDocuments);
            }
        }

        // Behind the scene calls to pw api needs an active session. Call ActivateSession to get a session
        private ISession ActivateSession()
        {
            // Callers wrap the result in using so that the session is disposed when the call ends.
            // Sessions can nest: FindImportFolder opens one inside CheckImportStatus's session,
            // and the import thread calls EnsureImportSubfolder while its own session is open.
            return m_sessionManager.Activate();
        }

        public string GetPWProjectGuid()
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.{nameof(GetPWProjectGuid)}");
            using (ActivateSession())
            {
                // Converts the window's numeric project id into a project GUID. The "D" format
                // gives 32 hex digits in hyphenated groups, with no braces.
                var guid = TransmittalLibrary.GetInstance().GetPWProjectGuidFromId(m_parentWindow.PWProjectId);
                return guid.ToString("D");
            }
        }

        /// <summary>
        /// With forceClose the browser closes at once and shouldClose is ignored. Otherwise
        /// shouldClose must parse as a CloseDialogChoice name or number; if it doesn't, nothing
        /// happens. Any parsed value other than ShouldClose still asks for a non-forced close, but
        /// leaves the close state unchanged.
        /// </summary>
        public void CloseDialog(bool forceClose, string shouldClose)
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.{nameof(CloseDialog)}");
            if (forceClose)
            {
                m_parentWindow.Browser.GetBrowser().CloseBrowser(forceClose);
                return;
            }

            if (!Enum.TryParse(shouldClose, out CloseDialogChoice closeDialogChoice))
            {
                return;
            }

            if (CloseDialogChoice.ShouldClose == closeDialogChoice)
            {
                // Set before CloseBrowser is called, so the shared dialog state already says
                // CanClose when the close request is made.
                m_currentBrowserDialogState.canBrowserClose = CanBrowserClose.CanClose;
            }

            m_parentWindow.Browser.GetBrowser().CloseBrowser(forceClose);
        }

        /// <summary>
        /// An unparsable package id returns quietly, with no log entry and no native call. The
        /// session is still opened and disposed.
        /// </summary>
        public void SelectIssuedPackage(string packageIdStr)
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.{nameof(SelectIssuedPackage)}");
            using (var session = ActivateSession())
            {
                if (!Guid.TryParse(packageIdStr, out var guid))
                {
                    return;
                }
                NativeCallbackHandler.CallbackHandler.SelectIssuedPackage(session, m_parentWindow.PWProjectId, guid);
            }
        }

        /// <summary>
        /// Enum.TryParse is case-sensitive here and also accepts numeric strings, including numbers
        /// that match no defined PackageListType value.
        /// </summary>
        public void ReloadPackageList(string listTypeStr)
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.{nameof(ReloadPackageList)}");
            using (var session = ActivateSession())
            {
                if (!Enum.TryParse(listTypeStr, out PackageListType packageListType))
                {
                    return;
                }
                NativeCallbackHandler.CallbackHandler.ReloadPackageList(session, m_parentWindow.PWProjectId, packageListType);
            }
        }

        /// <summary>
        /// Both inputs must parse before the list is refreshed. The package id is checked first,
        /// and either failure returns without a native call.
        /// </summary>
        public void RefreshPackageInformationInList(string listTypeStr, string packageIdStr)
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.{nameof(RefreshPackageInformationInList)}");
            using (var session = ActivateSession())
            {
                if (!Guid.TryParse(packageIdStr, out var guid))
                {
                    return;
                }

                if (!Enum.TryParse(listTypeStr, out PackageListType listType))
                {
                    return;
                }

                NativeCallbackHandler.CallbackHandler.RefreshPackageInformationInList(session, m_parentWindow.PWProjectId,
                    listType, guid);
            }
        }

        /// <summary>
        /// The native call removes the package from the drafts list of the window's current
        /// project.
        /// </summary>
        public void RemovePackageFromDraftsList(string packageIdStr)
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.{nameof(RemovePackageFromDraftsList)}");
            using (var session = ActivateSession())
            {
                if (!Guid.TryParse(packageIdStr, out var guid))
                {
                    return;
                }

                NativeCallbackHandler.CallbackHandler.RemovePackageFromDraftsList(session, m_parentWindow.PWProjectId,
                    guid);
            }
        }

        /// <summary>
        /// Has no entry log and no exception wrapper. It returns the integer id that the native
        /// handler gives for subpath under importFolderId. The import thread also calls it, through
        /// the delegate handed to PortalImportSource.
        /// </summary>
        public int EnsureImportSubfolder(int importFolderId, string subpath)
        {
            using (var session = ActivateSession())
            {
                return NativeCallbackHandler.CallbackHandler.EnsureImportSubfolder(session, importFolderId, subpath);
            }
        }

        /// <summary>
        /// Parsing happens on the calling thread, so malformed import data or an unknown import
        /// type throws back to the caller. The rest runs on a new thread and this method returns at
        /// once; progress and prompts travel through ImportCallbackHandler. ResumeImport and
        /// CancelImport find this import only by a processorId that equals callback.Id.
        /// </summary>
        public void StartImport(string processorId, string packageIdStr, string importTypeSerialized, bool automatic, string importDataSerialized)
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.StartImport({processorId}, {packageIdStr}, {importTypeSerialized})");
            // JsonConvert throws if importDataSerialized is null, before any thread is started.
            var importData = JsonConvert.DeserializeObject<PackageImportData>(importDataSerialized);
            if (!Enum.TryParse(importTypeSerialized, out ImportType importType))
            {
                m_logger.LogError("Unrecognized import type - " + importTypeSerialized);
                throw new ArgumentException("Invalid import type", nameof(importTypeSerialized));
            }

            // Marks the import as incoming for the correspondence and RFI import types.
            // EnsureImportFolder uses this flag to choose the import folder.
            bool isIncoming = (importType == ImportType.IncomingCorrespondence ||
                               importType == ImportType.IncomingRfi || importType == ImportType.IncomingCorrespondence)
                ? true
                : false;
            var callback = new ImportCallbackHandler(processorId, m_logger, m_jsExecutor);
            // A new Thread is a foreground thread by default, so a running import keeps the
            // process alive until it ends.
            var thread = new Thread(() =>
            {
                using (var session = ActivateSession())
                {
                    // A bad package id ends the thread before any folder is created or any context
                    // is registered. The caller gets no signal; the callback is neither disposed
                    // nor registered.
                    if (!Guid.TryParse(packageIdStr, out var guid))
                    {
                        return;
                    }

                    // Gets or creates the import folder for the window's project under
                    // importData.RootPath. Its TargetFolderId becomes the parent for subfolders
                    // the source asks for later.
                    var importFolder =
                        NativeCallbackHandler.CallbackHandler.EnsureImportFolder(session, m_parentWindow.PWProjectId, isIncoming,
                            importData.RootPath, true);

                    // The second argument is true only for manual imports. The lambda lets the
                    // source create nested folders through EnsureImportSubfolder, which opens its
                    // own session.
                    using (var source = new PortalImportSource(true, !automatic, importData, importFolder, callback,
                               innerPath => EnsureImportSubfolder(importFolder.TargetFolderId, innerPath)))
                    {
                        var documentStorage = new ProjectWiseDocumentStorage(false, false);
                        var controller = new ImportPackage(source, documentStorage);
                        // The context is registered before Import starts, so Resume or Cancel
                        // calls made while the import runs can reach its progress control and
                        // callback.
                        lock (m_importContext)
                        {
                            m_importContext[callback.Id] = new ImportContext(source.ProgressControl, callback);
                        }

                        // Exceptions from the import are logged and not rethrown. An unhandled
                        // exception on this thread would end the process.
                        try
                        {
                            controller.Import();
                            source.EnsureFinished();
                        }
                        catch (Exception ex)
                        {
                            m_logger.LogError(ex, "Error during import");
                        }
                        finally
                        {
                            // Runs on success and on failure. After the context is removed,
                            // ResumeImport and CancelImport for this id only log a warning.
                            callback.Dispose();
                            lock (m_importContext)
                            {
                                m_importContext.Remove(callback.Id);
                            }
                        }
                    }
                }
            });
            thread.Start();
        }

        /// <summary>
        /// Counts what an import would do without importing anything. For example, 5 attachments
        /// with 4 valid bindings, 3 of which already exist, give NewDocumentCount 5,
        /// NewVersionCount 3, SkippedDocumentCount 1 and three binding-id tooltips.
        /// </summary>
        public string CheckImportStatus(string importTypeSerialized, string importDataSerialized)
        {
            using (var session = ActivateSession())
            {
                LogMethodStart($"{nameof(CallbackFromJSHandler)}.{nameof(CheckImportStatus)}({importTypeSerialized})");
                var importData = JsonConvert.DeserializeObject<PackageImportData>(importDataSerialized);
                var documentStorage = new ProjectWiseDocumentStorage(false, false);
                // ToDictionary throws if two attachments resolve to the same document id, and the
                // exception leaves this method.
                var documentGuidToBinding = importData.Attachments
                    .Select(a => CloudImportFileInfo.ExtractBindingId(a.Bindings))
                    .Where(fileInfo => fileInfo.IsValid)
                    .ToDictionary(fileInfo => fileInfo.DocumentId, fileInfo => fileInfo.BindingId);
                var documentIds = documentGuidToBinding.Keys.ToArray();
                var existingDocuments = documentStorage.CollectDocumentPrimaryVersions(documentIds);
                int expectedAttachmentCount = importData.Attachments.Count();
                int existingDocumentCount = existingDocuments.Count;
                int newDocumentCount = expectedAttachmentCount;
                int newVersionCount = existingDocumentCount;
                int skippedDocumentCount = expectedAttachmentCount - documentIds.Length;
                // Looks up a target folder only when at least one document already exists.
                // Otherwise TargetFolderGuid is serialized as null.
                string folderGuid = (existingDocumentCount > 0) ? FindImportFolder(importData, existingDocuments).ToString() : null;
                return JsonConvert.SerializeObject(new
                {
                    NewDocumentCount = newDocumentCount,
                    NewVersionCount = newVersionCount,
                    NotValidVersionCount = 0,
                    SkippedDocumentCount = skippedDocumentCount,
                    TargetFolderGuid = folderGuid,
                    Tooltips = existingDocuments.Keys.Select(guid => documentGuidToBinding[guid]).ToArray()
                });
            }
        }

        /// <summary>
        /// Prefers the folder already at importData.RootPath in the window's project; Guid.Empty
        /// means no such folder was found. Otherwise it uses the ProjectGuid of the first existing
        /// document. The caller calls this only when existingDocuments is non-empty, so First does
        /// not throw.
        /// </summary>
        private Guid FindImportFolder(PackageImportData importData, Dictionary<Guid, DocumentVersionInfo> existingDocuments)
        {
            using (var session = ActivateSession())
            {
                var folderGuid = NativeCallbackHandler.CallbackHandler.GetExistingFolderGuid(session, this.m_parentWindow.PWProjectId, importData.RootPath);
                if (Guid.Empty != folderGuid)
                {
                    return folderGuid;
                }
            }
            return existingDocuments.First().Value.ProjectGuid;
        }

        /// <summary>
        /// An unrecognized option is logged and treated as Cancel, so a bad value ends the paused
        /// step instead of leaving it waiting.
        /// </summary>
        public void ResumeImport(string processorId, string chosenOptionSerialized)
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.ResumeImport({processorId}, {chosenOptionSerialized})");
            if (!Enum.TryParse(chosenOptionSerialized, out UserChosenOption chosenOption))
            {
                m_logger.LogError("unrecognized option in CallbackFromJSHandler.ResumeImport");
                chosenOption = UserChosenOption.Cancel;
            }

            ImportContext context = null;
            bool contextFound = false;
            // Only the lookup is done under the lock. Resume runs outside it, so a slow resume
            // does not block other lookups or the import thread's removal of its context.
            lock (m_importContext)
            {
                contextFound = m_importContext.TryGetValue(processorId, out context);
            }

            if (!contextFound)
            {
                m_logger.LogWarning($"Import process '{processorId}' is not running. Nothing to resume");
                return;
            }
            context.CallbackHandler.Resume(chosenOption);
        }

        /// <summary>
        /// Has no effect once the import thread has removed its context; in that case it only logs
        /// a warning.
        /// </summary>
        public void CancelImport(string processorId)
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.CancelImport ({processorId})");
            ImportContext context = null;
            bool contextFound = false;
            lock (m_importContext)
            {
                contextFound = m_importContext.TryGetValue(processorId, out context);
            }

            if (!contextFound)
            {
                m_logger.LogWarning($"Import process '{processorId}' is not running. Nothing to cancel");
                return;
            }
            context.ProgressControl.CancelImport();
        }

        /// <summary>
        /// Returns null when no one is logged in. Otherwise it returns JSON with the access token
        /// and its expiry in Unix seconds. DateTimeOffset treats a DateTime whose Kind is not Utc
        /// as local time, and ToUnixTimeSeconds drops fractional seconds.
        /// </summary>
        public string GetClientOidcToken()
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.{nameof(GetClientOidcToken)}");
            if (!m_oidcLogin.IsLoggedIn)
            {
                m_logger.LogInformation("User is not logged in.");
                return null;
            }

            return JsonConvert.SerializeObject(new OidcTokenDataResult
            {
                AccessToken = m_oidcLogin.SavedToken.AccessToken,
                ExpirationUnixSeconds = new DateTimeOffset(m_oidcLogin.SavedToken.AccessTokenExpiration)
                    .ToUnixTimeSeconds()
            });
        }

        /// <summary>
        /// ConfigureAwait(false) lets the rest of the method run on a thread-pool thread instead of
        /// the captured context. The result is the login's own success flag.
        /// </summary>
        public async Task<bool> TryOidcLoginWithRefreshToken()
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.{nameof(TryOidcLoginWithRefreshToken)}");
            return await m_oidcLogin.TryLoginRefreshToken().ConfigureAwait(false);
        }

        /// <summary>
        /// Opens the interactive login window and returns whether login succeeded.
        /// </summary>
        public async Task<bool> TryOidcLoginWithWindow()
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.{nameof(TryOidcLoginWithWindow)}");
            return await m_oidcLogin.TryLoginWindow().ConfigureAwait(false);
        }

        public bool IsUserLoggedInWithOidc()
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.{nameof(IsUserLoggedInWithOidc)}");
            return m_oidcLogin.IsLoggedIn;
        }

        /// <summary>
        /// Returns null when not logged in, after an Information log, so JavaScript can tell a
        /// missing login from an empty id.
        /// </summary>
        public string GetOidcLoggedInUserId()
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.{nameof(GetOidcLoggedInUserId)}");
            if (!m_oidcLogin.IsLoggedIn)
            {
                m_logger.LogInformation($"{nameof(CallbackFromJSHandler)}.{nameof(GetOidcLoggedInUserId)} Not logged in. Returning null");
                return null;
            }
            return m_oidcLogin.SavedToken.UserId;
        }

        /// <summary>
        /// Serialization errors are logged in full and then rethrown to the caller.
        /// </summary>
        public string GetNavigateToData()
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.{nameof(GetNavigateToData)}");
            try
            {
                return JsonConvert.SerializeObject(m_navData);
            }
            catch (Exception exc)
            {
                m_logger.LogError(exc.ToString());
                throw;
            }
        }

        /// <summary>
        /// An empty id list skips the session and returns an empty Property map. The property
        /// reader is not given the session; it relies on the session being active while the using
        /// block runs.
        /// </summary>
        public string DocumentsGetStringProperty(string documentGuidsSerialized, int propertyId)
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.{nameof(DocumentsGetStringProperty)}");
            return m_pwExceptionHandler.CatchAndLogPweException(() =>
            {
                var documentGuids = JsonConvert.DeserializeObject<ICollection<Guid>>(documentGuidsSerialized);
                var documents = new Dictionary<Guid, string>();

                if (documentGuids.Any())
                {
                    using (var session = ActivateSession())
                    {
                        documents = ProjectWiseDocumentsProperties.GetDocumentsStringProperty(documentGuids, propertyId);
                    }
                }

                return JsonConvert.SerializeObject(new DocumentsGetStringPropertyResult
                {
                    Property = documents
                });
            }, $"{nameof(CallbackFromJSHandler)}.{nameof(DocumentsGetStringProperty)}", m_currentErrorHandlerId);
        }

        /// <summary>
        /// Same flow as the string variant, but the values are longs, keyed by document GUID.
        /// </summary>
        public string DocumentsGetIntegerProperty(string documentGuidsSerialized, int propertyId)
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.{nameof(DocumentsGetIntegerProperty)}");
            return m_pwExceptionHandler.CatchAndLogPweException(() =>
            {
                var documentGuids = JsonConvert.DeserializeObject<ICollection<Guid>>(documentGuidsSerialized);
                var documents = new Dictionary<Guid, long>();

                if (documentGuids.Any())
                {
                    using (var session = ActivateSession())
                    {
                        documents = ProjectWiseDocumentsProperties.GetDocumentsIntegerProperty(documentGuids, propertyId);
                    }
                }

                return JsonConvert.SerializeObject(new DocumentsGetLongPropertyResult
                {
                    Property = documents
                });
            }, $"{nameof(CallbackFromJSHandler)}.{nameof(DocumentsGetIntegerProperty)}", m_currentErrorHandlerId);
        }

        /// <summary>
        /// Guid values are turned into "D" strings so that JavaScript gets the same format as the
        /// document ids elsewhere.
        /// </summary>
        public string DocumentsGetGuidProperty(string documentGuidsSerialized, int propertyId)
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.{nameof(DocumentsGetGuidProperty)}");
            return m_pwExceptionHandler.CatchAndLogPweException(() =>
            {
                var documentGuids = JsonConvert.DeserializeObject<ICollection<Guid>>(documentGuidsSerialized);
                var documents = new Dictionary<Guid, Guid>();

                if (documentGuids.Any())
                {
                    using (var session = ActivateSession())
                    {
                        documents = ProjectWiseDocumentsProperties.GetDocumentsGuidProperty(documentGuids, propertyId);
                    }
                }

                return JsonConvert.SerializeObject(new DocumentsGetStringPropertyResult
                {
                    Property = documents.ToDictionary(k => k.Key, v => v.Value.ToString("D"))
                });
            }, $"{nameof(CallbackFromJSHandler)}.{nameof(DocumentsGetGuidProperty)}", m_currentErrorHandlerId);
        }

        /// <summary>
        /// Obsolete only produces compiler warnings for C# callers. JavaScript calls to this method
        /// behave as before.
        /// </summary>
        [Obsolete("DocumentsGetItemFlags is deprecated, use GetDocumentsIntegerProperty instead.")]
        public string DocumentsGetItemFlags(string documentGuidsSerialized)
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.{nameof(DocumentsGetItemFlags)}");
            return m_pwExceptionHandler.CatchAndLogPweException(() =>
            {
                var documentGuids = JsonConvert.DeserializeObject<ICollection<Guid>>(documentGuidsSerialized);
                var documents = new Dictionary<Guid, long>();

                if (documentGuids.Any())
                {
                    using (var session = ActivateSession())
                    {
                        documents = ProjectWiseDocumentsProperties.GetDocumentsIntegerProperty(documentGuids, (int)ProjectWise.Document.Buffer.Property.ItemFlags);
                    }
                }

                // Each long flag value is narrowed to int. In an unchecked context the high bits
                // are dropped; for example, 0x100000001 becomes 1.
                return JsonConvert.SerializeObject(new DocumentGetItemFlagsResult
                {
                    ItemFlags = documents.ToDictionary(
                        item => item.Key,
                         item => (int)item.Value)
                });
            }, $"{nameof(CallbackFromJSHandler)}.{nameof(DocumentsGetItemFlags)}", m_currentErrorHandlerId);
        }

        /// <summary>
        /// Reads the ItemType property as a long and returns it under ItemTypes.
        /// </summary>
        [Obsolete("DocumentsGetItemType is deprecated, use GetDocumentsIntegerProperty instead.")]
        public string DocumentsGetItemType(string documentGuidsSerialized)
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.{nameof(DocumentsGetItemType)}");
            return m_pwExceptionHandler.CatchAndLogPweException(() =>
            {
                var documentGuids = JsonConvert.DeserializeObject<ICollection<Guid>>(documentGuidsSerialized);
                var documents = new Dictionary<Guid, long>();

                if (documentGuids.Any())
                {
                    using (var session = ActivateSession())
                    {
                        documents = ProjectWiseDocumentsProperties.GetDocumentsIntegerProperty(documentGuids, (int)ProjectWise.Document.Buffer.Property.ItemType);
                    }
                }

                return JsonConvert.SerializeObject(new DocumentGetItemTypeResult
                {
                    ItemTypes = documents.ToDictionary(
                        item => item.Key,
                        item => item.Value)
                });
            }, $"{nameof(CallbackFromJSHandler)}.{nameof(DocumentsGetItemType)}", m_currentErrorHandlerId);
        }

        /// <summary>
        /// Reads the VersionNumber property as a long for each document.
        /// </summary>
        [Obsolete("DocumentsGetVersionNumber is deprecated, use GetDocumentsIntegerProperty instead.")]
        public string DocumentsGetVersionNumber(string documentGuidsSerialized)
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.{nameof(DocumentsGetVersionNumber)}");
            return m_pwExceptionHandler.CatchAndLogPweException(() =>
            {
                var documentGuids = JsonConvert.DeserializeObject<ICollection<Guid>>(documentGuidsSerialized);
                var documents = new Dictionary<Guid, long>();

                if (documentGuids.Any())
                {
                    using (var session = ActivateSession())
                    {
                        documents = ProjectWiseDocumentsProperties.GetDocumentsIntegerProperty(documentGuids, (int)ProjectWise.Document.Buffer.Property.VersionNumber);
                    }
                }

                return JsonConvert.SerializeObject(new DocumentGetVersionNumResult
                {
                    VersionNumbers = documents
                });
            }, $"{nameof(CallbackFromJSHandler)}.{nameof(DocumentsGetVersionNumber)}", m_currentErrorHandlerId);
        }

        /// <summary>
        /// Reads the FileName string property for each document.
        /// </summary>
        [Obsolete("DocumentsGetFileName is deprecated, use GetDocumentsStringProperty instead.")]
        public string DocumentsGetFileName(string documentGuidsSerialized)
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.{nameof(DocumentsGetFileName)}");
            return m_pwExceptionHandler.CatchAndLogPweException(() =>
            {
                var documentGuids = JsonConvert.DeserializeObject<ICollection<Guid>>(documentGuidsSerialized);
                var documents = new Dictionary<Guid, string>();

                if (documentGuids.Any())
                {
                    using (var session = ActivateSession())
                    {
                        documents = ProjectWiseDocumentsProperties.GetDocumentsStringProperty(documentGuids, (int)ProjectWise.Document.Buffer.Property.FileName);
                    }
                }

                return JsonConvert.SerializeObject(new DocumentGetFileNameResult
                {
                    FileNames = documents
                });
            }, $"{nameof(CallbackFromJSHandler)}.{nameof(DocumentsGetFileName)}", m_currentErrorHandlerId);
        }

        /// <summary>
        /// Reads the Name string property for each document.
        /// </summary>
        [Obsolete("DocumentsGetDocumentName is deprecated, use GetDocumentsStringProperty instead.")]
        public string DocumentsGetDocumentName(string documentGuidsSerialized)
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.{nameof(DocumentsGetDocumentName)}");
            return m_pwExceptionHandler.CatchAndLogPweException(() =>
            {
                var documentGuids = JsonConvert.DeserializeObject<ICollection<Guid>>(documentGuidsSerialized);
                var documents = new Dictionary<Guid, string>();

                if (documentGuids.Any())
                {
                    using (var session = ActivateSession())
                    {
                        documents = ProjectWiseDocumentsProperties.GetDocumentsStringProperty(documentGuids, (int)ProjectWise.Document.Buffer.Property.Name);
                    }
                }

                return JsonConvert.SerializeObject(new DocumentGetDocumentNameResult
                {
                    DocumentNames = documents
                });
            }, $"{nameof(CallbackFromJSHandler)}.{nameof(DocumentsGetDocumentName)}", m_currentErrorHandlerId);
        }

        /// <summary>
        /// An unparsable id gives an empty AllReferences list instead of an error, and no session
        /// is opened.
        /// </summary>
        public string DocumentGetAllReferences(string documentGuidStr)
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.{nameof(DocumentGetAllReferences)}");
            return m_pwExceptionHandler.CatchAndLogPweException(() =>
            {
                IEnumerable<Guid> allReferences = new List<Guid>();

                if (Guid.TryParse(documentGuidStr, out var documentGuid))
                {
                    using (var session = ActivateSession())
                    {
                        allReferences = NativeCallbackHandler.CallbackHandler.DocumentGetAllReferences(session, documentGuid);
                    }
                }

                return JsonConvert.SerializeObject(new DocumentGetAllReferencesResult
                {
                    AllReferences = allReferences.Select(g => g.ToString("D"))
                });
            }, $"{nameof(CallbackFromJSHandler)}.{nameof(DocumentGetAllReferences)}", m_currentErrorHandlerId);
        }

        /// <summary>
        /// The result is keyed by each document's GUID in "D" form, and each key maps to that
        /// document's versions.
        /// </summary>
        public string DocumentsGetVersions(string documentGuidsSerialized)
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.{nameof(DocumentsGetVersions)}({documentGuidsSerialized})");
            return m_pwExceptionHandler.CatchAndLogPweException(() =>
            {
                var documentGuids = JsonConvert.DeserializeObject<ICollection<Guid>>(documentGuidsSerialized);
                var result = new DocumentGetVersionsResult
                {
                    DocumentVersions = new Dictionary<string, IEnumerable<DocumentVersionResult>>(),
                };

                if (documentGuids.Any())
                {
                    using (var session = ActivateSession())
                    {
                        var documents = NativeCallbackHandler.CallbackHandler.DocumentsGetVersions(session, documentGuids);
                        foreach (var doc in documents)
                        {
                            // Select is deferred, so each version list is projected while
                            // SerializeObject enumerates it, after the session has been disposed.
                            // Add throws if two keys format to the same string.
                            result.DocumentVersions.Add(doc.Key.ToString("D"), doc.Value.Select(v => new DocumentVersionResult
                            {
                                DocumentId = v.DocumentId.ToString("D"),
                                VersionNumber = v.VersionNumber,
                            }));
                        }
                    }
                }

                return JsonConvert.SerializeObject(result);
            }, $"{nameof(CallbackFromJSHandler)}.{nameof(DocumentsGetVersions)}", m_currentErrorHandlerId);
        }

        /// <summary>
        /// Blocks the calling thread until the user closes the native browse dialog, then returns
        /// the chosen document ids as "D" strings.
        /// </summary>
        public string ShowBrowseDocumentsDialog()
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.{nameof(ShowBrowseDocumentsDialog)}");
            return m_pwExceptionHandler.CatchAndLogPweException(() =>
            {
                using (var session = ActivateSession())
                {
                    nint parentWindowHandle = IntPtr.Zero;
                    // WPF window handles must be read on the window's UI thread. Invoke runs the
                    // lambda there and waits, so the handle is set before BrowseDocuments uses it.
                    m_parentWindow.Dispatcher.Invoke(() =>
                    {
                        parentWindowHandle = new WindowInteropHelper(m_parentWindow).Handle;
                    });
                    var browseTask = NativeCallbackHandler.CallbackHandler.BrowseDocuments(session,
                        parentWindowHandle);
                    // Task.WaitAll wraps any failure of the browse task in an AggregateException.
                    Task.WaitAll(browseTask.Task);
                    var result = browseTask.Task.Result.Select(g => g.ToString("D")).ToList();
                    return JsonConvert.SerializeObject(new BrowseDocumentsResult
                    {
                        DocumentsIds = result
                    });
                }
            }, $"{nameof(CallbackFromJSHandler)}.{nameof(ShowBrowseDocumentsDialog)}", m_currentErrorHandlerId);
        }

        /// <summary>
        /// Entries that are not valid GUIDs are skipped without warning. One processor is made per
        /// processorId on the first call and reused by later calls, so downloads from repeated
        /// calls share its state and cleanup.
        /// </summary>
        public void StartDocumentDownloadToTempDirectory(string processorId, string documentIdsSerialized)
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.StartDownloadDocumentsToTempDirectory({processorId}, {documentIdsSerialized})");
            m_pwExceptionHandler.CatchAndLogPweException(() =>
            {
                DownloadDocumentsToTempDirectoryParameters documentsParameters = JsonConvert.DeserializeObject<DownloadDocumentsToTempDirectoryParameters>(documentIdsSerialized);

                List<Guid> guids = new List<Guid>();

                foreach (string docIdStr in documentsParameters.DocumentIds)
                {
                    if (Guid.TryParse(docIdStr, out Guid docId))
                    {
                        guids.Add(docId);
                    }
                }

                // The key check is made before the lock, and only the creation and Add happen
                // inside it.
                if (!m_ongoingDownloads.ContainsKey(processorId))
                {
                    this.m_logger.LogTrace($"{nameof(CallbackFromJSHandler)}.StartDownloadDocumentsToTempDirectory({processorId}) - Processor doesn't exist, creating");
                    lock (m_ongoingDownloads)
                    {
                        var downloadCallbackHandler = new DocumentDownloadCallbackHandler(
                            processorId,
                            this.m_logger,
                            this.m_jsExecutor);

                        var downloadProcessor = new DocumentDownloadProcessor(
                             processorId,
                             this.m_sessionManager,
                             downloadCallbackHandler,
                             m_documentDownloadPathStorage,
                             this.m_logger);

                        this.m_ongoingDownloads.Add(processorId, downloadProcessor);
                    }
                }

                // Looked up again after the creation block, so new and existing processors go
                // through the same path.
                IDocumentDownloadProcessor processor = this.m_ongoingDownloads[processorId];

                this.m_logger.LogTrace($"{nameof(CallbackFromJSHandler)}.StartDownloadDocumentsToTempDirectory({processorId}, {documentIdsSerialized}) - Starting. "
                    + JsonConvert.SerializeObject(guids));

                // Starts one download per parsed id, in the order they were given.
                guids.ForEach(d => processor.StartDocumentDownload(d));

                // The true value is not used; the method's return type is void.
                return true;
            }, $"{nameof(CallbackFromJSHandler)}.StartDownloadDocumentsToTempDirectory", m_currentErrorHandlerId);
        }

        /// <summary>
        /// Returns true once the id parses, even when no current download matches it. Returns false
        /// for an unknown processor or a bad id.
        /// </summary>
        public bool CancelDocumentDownloadByDocumentId(string processorId, string documentIdStr)
        {
            this.m_logger.LogTrace($"{nameof(CallbackFromJSHandler)}.{nameof(CancelDocumentDownloadByDocumentId)}({processorId}, {documentIdStr})");
            return m_pwExceptionHandler.CatchAndLogPweException(() =>
            {
                if (this.m_ongoingDownloads.TryGetValue(processorId, out IDocumentDownloadProcessor? processor))
                {
                    if (Guid.TryParse(documentIdStr, out Guid docId))
                    {
                        // ToList copies the matching entries first, so cancelling cannot change
                        // the sequence while it is being walked. Each match triggers a cancel by
                        // its document id.
                        processor.CurrentDownloads
                            .Where(d => d.documentId == docId).ToList()
                            .ForEach(d => processor.CancelDownloadByDocumentId(d.documentId));

                        return true;
                    }
                    else
                    {
                        m_logger.LogWarning($"{nameof(CallbackFromJSHandler)}.{nameof(CancelDocumentDownloadByDocumentId)}, documentId not valid " + documentIdStr);
                        return false;
                    }
                }
                else
                {
                    m_logger.LogWarning($"{nameof(CallbackFromJSHandler)}.{nameof(CancelDocumentDownloadByDocumentId)}, ongoingDownloads does not contain " + processorId);
                    return false; // doesn't exist
                }
            }, $"{nameof(CallbackFromJSHandler)}.{nameof(CancelDocumentDownloadByDocumentId)}", m_currentErrorHandlerId);
        }

        /// <summary>
        /// Guid.TryParse is false for null and for any malformed string, so both cases run a full
        /// cleanup of the processor, passing null. Only a valid GUID limits cleanup to a single
        /// download path.
        /// </summary>
        public bool CleanupDocumentDownload(string processorId, string? documentPathIdStr = null)
        {
            this.m_logger.LogTrace($"{nameof(CallbackFromJSHandler)}.{nameof(CleanupDocumentDownload)}({processorId}, {documentPathIdStr})");
            return m_pwExceptionHandler.CatchAndLogPweException(() =>
            {
                IDocumentDownloadProcessor processor;
                if (m_ongoingDownloads.TryGetValue(processorId, out processor))
                {
                    if (Guid.TryParse(documentPathIdStr, out Guid pathGuid))
                    {
                        this.m_logger.LogTrace($"{nameof(CallbackFromJSHandler)}.{nameof(CleanupDocumentDownload)}({processorId}, {documentPathIdStr}) - Cleanup for docPathId");
                        return processor.CleanupByPathId(pathGuid);
                    }
                    else
                    {
                        this.m_logger.LogTrace($"{nameof(CallbackFromJSHandler)}.{nameof(CleanupDocumentDownload)}({processorId}, {documentPathIdStr}) - Cleanup FULL");
                        return processor.CleanupByPathId(null);
                    }
                }
                else
                {
                    this.m_logger.LogWarning($"{nameof(CallbackFromJSHandler)}.{nameof(CleanupDocumentDownload)}({processorId}, {documentPathIdStr}) - Cleanup Processor doesn't exist");
                    return false; // processor doesn't exist
                }
            }, $"{nameof(CallbackFromJSHandler)}.{nameof(CleanupDocumentDownload)}", m_currentErrorHandlerId);
        }

        /// <summary>
        /// Picks the downloaded files whose path ids are in the request and passes their paths to
        /// the file dialog handler for the next file input. Returns whatever that handler reports.
        /// </summary>
        public bool SelectDocumentsByDocumentPathIdForInput(string processorId, string inputSerialized)
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.{nameof(SelectDocumentsByDocumentPathIdForInput)}({processorId}, {inputSerialized})");
            return m_pwExceptionHandler.CatchAndLogPweException(() =>
            {
                SelectDocumentsByDocumentPathIdForInputParameters inputParameters = JsonConvert.DeserializeObject<SelectDocumentsByDocumentPathIdForInputParameters>(inputSerialized);

                var documentsPathIds = new List<Guid>();
                foreach (string docPathStr in inputParameters.DocumentPathIds)
                {
                    if (Guid.TryParse(docPathStr, out Guid docPathId))
                    {
                        documentsPathIds.Add(docPathId);
                    }
                }

                this.m_logger.LogTrace($"{nameof(CallbackFromJSHandler)}.{nameof(SelectDocumentsByDocumentPathIdForInput)}({processorId}, {inputSerialized}) - Parsed list {documentsPathIds.ToString()}");

                if (m_ongoingDownloads.TryGetValue(processorId, out IDocumentDownloadProcessor? processor))
                {
                    // Distinct stops a file from being listed twice when several download entries
                    // share one downloaded path.
                    var selectedPath = processor.CurrentDownloads
                        .Where(d => documentsPathIds.Contains(d.downloadedPathId))
                        .Select(d => d.downloadedPath)
                        .Distinct().ToList();

                    return this.m_fileDialogHandler.SetDownloadedDocumentsForNextInput(selectedPath);
                }
                else
                {
                    m_logger.LogWarning($"{nameof(CallbackFromJSHandler)}.{nameof(SelectDocumentsByDocumentPathIdForInput)}({processorId}, {inputSerialized}) - processor does not exist");
                    return false;
                }
            }, $"{nameof(CallbackFromJSHandler)}.{nameof(SelectDocumentsByDocumentPathIdForInput)}", m_currentErrorHandlerId);
        }

        /// <summary>
        /// Sends a left-button press, waits delayMs, then sends the release at the same point,
        /// giving one click. Because of ConfigureAwait(false), the release may be sent from a
        /// thread-pool thread.
        /// </summary>
        public async Task SimulateMouseClick(int x, int y, int delayMs)
        {
            m_parentWindow.Browser.GetBrowser().GetHost().SendMouseClickEvent(x, y, MouseButtonType.Left, false,
                 1, CefEventFlags.LeftMouseButton);

            await Task.Delay(delayMs).ConfigureAwait(false);
            m_parentWindow.Browser.GetBrowser().GetHost().SendMouseClickEvent(x, y, MouseButtonType.Left, true,
                1, CefEventFlags.LeftMouseButton);
        }

        /// <summary>
        /// Sends one Char key event only, with no key-down or key-up events. Any exception is
        /// logged and rethrown.
        /// </summary>
        public void SimulateEnterButtonPress()
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.SelectDocumentsForInput");
            try
            {
                m_parentWindow.Browser.GetBrowser().GetHost().SendKeyEvent(new KeyEvent
                {
                    Type = KeyEventType.Char,
                    WindowsKeyCode = 0x0D
                });
            }
            catch (Exception exc)
            {
                m_logger.LogError(exc.ToString());
                throw;
            }
        }

        public bool OpenUrlInNewWindow(string url)
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.{nameof(OpenUrlInNewWindow)}");
            // Returns false when the window has no dispatcher, so nothing is opened.
            if (null == m_parentWindow.Dispatcher)
            {
                m_logger.LogError("m_parentWindow.Dispatcher is null");
                return false;
            }

            // Invoke waits until the new dialog has been created on the UI thread. It is opened
            // with the hosting window's handle and the current project id.
            m_parentWindow.Dispatcher.Invoke(() =>
            {
                var wih = new WindowInteropHelper(m_parentWindow);
                var hostingWindowPtr = wih.Handle;
                EmbeddedBrowserWindowFactory.CreatePackageDlg(new JSCommunicationData.NavigationForPortal.Other.OtherUrlActionData()
                {
                    Url = url
                }, m_parentWindow.PWProjectId, hostingWindowPtr, m_sessionManager, false);
            });

            return true;
        }

        /// <summary>
        /// null resets the last valid identifier to Guid.Empty and returns true. A malformed string
        /// returns false and leaves the stored identifier unchanged.
        /// </summary>
        public bool SetPageIdentifier(string strId)
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.{nameof(SetPageIdentifier)}");
            if (null == strId)
            {
                m_logger.LogInformation(
                    $"SetPageIdentifier, id = null, setting lastValidId to: {Guid.Empty}");
                m_parentWindow.LastValidIdentifier = Guid.Empty;
                return true;
            }
            else if (Guid.TryParse(strId, out var guid))
            {
                m_logger.LogInformation(
                    $"SetPageIdentifier, setting lastValidId to: {guid}");
                m_parentWindow.LastValidIdentifier = guid;
                return true;
            }
            else
            {
                m_logger.LogWarning(
                    $"SetPageIdentifier. Invalid guid");
                return false;
            }
        }

        /// <summary>
        /// Passes url and name straight to the CefSharp cookie manager. With both null, CefSharp
        /// deletes all cookies.
        /// </summary>
        public bool DeleteCookies(string? url = null, string? name = null)
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.DeleteCookies({url}, {name})");

            return m_parentWindow.Browser.GetCookieManager().DeleteCookies(url, name);
        }

        /// <summary>
        /// Errors caught by later wrapped calls are recorded under this id until another id is set.
        /// </summary>
        public void ErrorHandlerSetActiveId(string errorHandlerId)
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.{nameof(ErrorHandlerSetActiveId)}({errorHandlerId})");
            m_currentErrorHandlerId = errorHandlerId;
            return;
        }

        /// <summary>
        /// Returns null when no errors were recorded for the id, and a JSON array of them
        /// otherwise.
        /// </summary>
        public string? ErrorHandlerGetErrorsById(string errorHandlerId)
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.{nameof(ErrorHandlerGetErrorsById)}({errorHandlerId})");
            if (m_errorStore.Errors.TryGetValue(errorHandlerId, out var errors))
            {
                return JsonConvert.SerializeObject(errors);
            } else
            {
                return null;
            }
        }

        public void ErrorHandlerClearErrorsForId(string errorHandlerId)
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.{nameof(ErrorHandlerClearErrorsForId)}({errorHandlerId})");
            m_errorStore.ClearErrors(errorHandlerId);
        }

        /// <summary>
        /// With ignoreChanges the close state is set to CanClose before reloading, so the reload is
        /// not held back by unsaved-change checks that use that state.
        /// </summary>
        public void ReloadPage(bool ignoreChanges)
        {
            LogMethodStart($"{nameof(CallbackFromJSHandler)}.{nameof(ReloadPage)}({ignoreChanges})");
            if (ignoreChanges)
            {
                this.m_currentBrowserDialogState.canBrowserClose = CanBrowserClose.CanClose;
            }
            m_parentWindow.Browser.GetBrowser().Reload();
        }

        /// <summary>
        /// Runs on the UI thread and does nothing if the window has already closed.
        /// </summary>
        public void FocusWindow()
        {
            m_parentWindow.Dispatcher.Invoke(() =>
            {
                if (!m_parentWindow.IsClosed)
                {
                    m_parentWindow.Show();
                    m_parentWindow.EnsureFocused();
                }
            });
        }

        /// <summary>
        /// Writes to the shared PdfReviewLearning instance, so the choice applies outside this
        /// browser window as well.
        /// </summary>
        public void PdfLearnSetDoNotShowAgain(PdfLearnType learnType, bool doNotShowAgain)
        {
            PdfReviewLearning.Instance.SetDoNotShowState(learnType, doNotShowAgain);
        }

        /// <summary>
        /// locationStr must name a JsShouldShowDialogResult value. Otherwise the download is not
        /// started and false is returned.
        /// </summary>
        public bool FileDownloadLocation(int downloadId, string locationStr)
        {
            var funcName = $"{nameof(CallbackFromJSHandler)}.{nameof(FileDownloadLocation)}({downloadId}, {locationStr})";
            LogMethodStart(funcName);
            return m_pwExceptionHandler.CatchAndLogPweException(() =>
            {
                if (Enum.TryParse<JsShouldShowDialogResult>(locationStr, out var location))
                {
                    return m_fileDownloads.StartDownload(location, downloadId);
                }

                m_logger.LogWarning($"{funcName} - can't parse enum");
                return false;
            }, funcName, m_currentErrorHandlerId);
        }

        /// <summary>
        /// A null downloadId is passed on unchanged; the download manager decides what null covers.
        /// </summary>
        public bool FileDownloadCleanup(int? downloadId = null, bool deleteFiles = true)
        {
            var funcName = $"{nameof(CallbackFromJSHandler)}.{nameof(FileDownloadCleanup)}({downloadId}, {deleteFiles})";
            LogMethodStart(funcName);
            return m_pwExceptionHandler.CatchAndLogPweException(() =>
            {
                return m_fileDownloads.CleanupDownload(downloadId, deleteFiles);
            }, funcName, m_currentErrorHandlerId);
        }

        /// <summary>
        /// An unknown update type is logged and returns false, and the download is left as it was.
        /// </summary>
        public bool FileDownloadUpdate(int downloadId, string updateTypeStr)
        {
            var funcName = $"{nameof(CallbackFromJSHandler)}.{nameof(FileDownloadUpdate)}({downloadId})";
            LogMethodStart(funcName);
            return m_pwExceptionHandler.CatchAndLogPweException(() =>
            {
                if (Enum.TryParse<FileDownloadUpdateType>(updateTypeStr, out var updateType))
                {
                    return m_fileDownloads.UpdateFileDownload(updateType, downloadId);
                }

                m_logger.LogWarning($"{funcName} - can't parse enum");
                return false;
            }, funcName, m_currentErrorHandlerId);
        }

        /// <summary>
        /// Only records or clears the open-after-download choice for that download; the download
        /// itself is not started or stopped.
        /// </summary>
        public bool FileDownloadOpenOnComplete(int downloadId, bool openOnComplete)
        {
            var funcName = $"{nameof(CallbackFromJSHandler)}.{nameof(FileDownloadOpenOnComplete)}({downloadId}, {openOnComplete})";
            LogMethodStart(funcName);
            return m_pwExceptionHandler.CatchAndLogPweException(() =>
            {
                return m_fileDownloads.OpenAfterDownload(downloadId, openOnComplete);
            }, funcName, m_currentErrorHandlerId);
        }

        /// <summary>
        /// The Select is deferred and runs while the result is serialized, reading each active
        /// download's state at that moment.
        /// </summary>
        public string FileDownloadGetActiveDownloads()
        {
            var funcName = $"{nameof(CallbackFromJSHandler)}.{nameof(FileDownloadGetActiveDownloads)}()";
            LogMethodStart(funcName);
            return m_pwExceptionHandler.CatchAndLogPweException(() =>
            {
                var downloads = m_fileDownloads.GetAllActiveDownloads().Select(pair => new Downloads.FileDownload.JsComData.ActiveDownloadResult()
                {
                    Id = pair.Key,
                    FileName = pair.Value.SuggestedFileName,
                    IsPaused = pair.Value.IsPaused,
                    RunOnDownload = pair.Value.RunOnDownload,
                    Status = pair.Value.Status
                });

                return JsonConvert.SerializeObject(new Downloads.FileDownload.JsComData.AllActiveDownloadsResult { Downloads = downloads });
            }, funcName, m_currentErrorHandlerId);
        }


        #region IDisposable Support

        /// <summary>
        /// Standard dispose pattern: only the first call does the work. The finalizer path
        /// (disposing false) releases nothing, because the processors are managed objects.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!m_disposedValue)
            {
                if (disposing)
                {
                    // Disposes each download processor but leaves them in the dictionary, so
                    // download calls made afterwards still find the disposed processors.
                    foreach (KeyValuePair<string, IDocumentDownloadProcessor> entry in m_ongoingDownloads)
                    {
                        entry.Value.Dispose();
                    }
                }

                m_disposedValue = true;
            }
        }
        #endregion IDisposable Support

        /// <summary>
        /// Set by the first Dispose call. Later calls see it and return without disposing anything
        /// again.
        /// </summary>
        private bool m_disposedValue; // To detect redundant calls

        /// <summary>
        /// Public entry point that disposes the download processors and sets the disposed flag.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
