/*
 * Relays one import's progress and questions from native code to the page's pwePluginImportHandler
 * object. Every call passes this instance's Id first, so the script can tell concurrent imports
 * apart. Progress calls send a message and return at once. The Can… and ShowImportWarnings calls
 * block a pool thread until the page answers through Resume. Disposing tells the script to forget
 * the Id and releases the wait handle.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Bentley.Deliverables.Common;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;

namespace Bentley.Deliverables.WebUI.Handlers
{
    class ImportCallbackHandler : IDisposable
    {
        public ImportCallbackHandler(string id, ILogger logger, IJavascriptSafeExecutor jsExecutor)
        {
            m_logger = logger;
            m_jsExecutor = jsExecutor;
            Id = id;
        }

        ~ImportCallbackHandler()
        {
            Dispose(false);
        }

        void ExecuteMethodAsync(string method, params object[] args)
        {
            // With Id "a", setProgress("s", 50) becomes pwePluginImportHandler.setProgress("a",
            // "s", 50). A null args array is treated as empty.
            var jsArguments = (new[] { Id }).Concat(args ?? Array.Empty<object>()).ToArray();
            m_jsExecutor.ExecuteJsAsync($"pwePluginImportHandler.{method}", jsArguments);
        }

        async Task<UserChosenOption> ExecuteInteractive(string method, params object[] args)
        {
            // The event starts signaled. It is reset before each question, so an earlier Resume
            // cannot satisfy this wait.
            m_waitForUserEvent.Reset();

            var jsArguments = (new[] { Id }).Concat(args).ToArray();
            // A false return means the script could not run, so Cancel is returned without
            // waiting. Otherwise the wait below lasts until Resume is called. Only one question
            // can be pending at a time, because the event and the stored choice are shared.
            if (!m_jsExecutor.ExecuteJsAsync($"pwePluginImportHandler.{method}", jsArguments))
            {
                // Return the default if we are shutting down and can't execute the user's interactive dialog request.
                return UserChosenOption.Cancel;
            }

            // WaitOne() will block until this instance's Resume() is called, thereby making this an interactive method call.
            await Task.Run(() => { m_waitForUserEvent.WaitOne(); }).ConfigureAwait(false);

            // We got a response back, so return the selection that the user made.
            return m_lastUserChoice;
        }

        void UnregisterInstance()
        {
            ExecuteMethodAsync("forget");
        }

        public string Id { get; }

        public void OnProgress(string stageId, int percentage)
        {
            m_logger.LogTrace($"ImportCallbackHandler.OnProgress ({percentage})");
            ExecuteMethodAsync("setProgress", stageId, percentage);
        }

        public void SetTargetFolder(Guid targetFolderId, string targetFolderPath)
        {
            m_logger.LogTrace($"ImportCallbackHandler.SetTargetFolder ({targetFolderId}, {targetFolderPath})");
            ExecuteMethodAsync("setTargetFolder", targetFolderId, targetFolderPath);
        }

        public void OnStartProgressStage(string stageId, string label, UInt64 size)
        {
            m_logger.LogTrace($"ImportCallbackHandler.OnStartProgressStage({label}, {size})");
            ExecuteMethodAsync("startProgressStage", stageId, label, size);
        }

        public void OnEndProgressStage(string stageId)
        {
            m_logger.LogTrace("ImportCallbackHandler.OnEndProgressStage");
            ExecuteMethodAsync("endProgressStage", stageId);
        }

        public void OnFinishImport()
        {
            m_logger.LogTrace("ImportCallbackHandler.OnFinishImport");
            ExecuteMethodAsync("finishImport");
        }

        public void OnShowImportFolder(Guid folderId, List<string> importedFileNames)
        {
            m_logger.LogTrace("ImportCallbackHandler.OnShowImportFolder");
            // Lists are sent as JSON strings, so the script must parse them.
            ExecuteMethodAsync("showImportFolder", folderId, JsonConvert.SerializeObject(importedFileNames));
        }

        public void OnShowProgress()
        {
            m_logger.LogTrace("ImportCallbackHandler.OnShowProgress");
            ExecuteMethodAsync("showProgress");
        }

        public void UpdateBindings(IEnumerable<FileBindingsInfo> bindings)
        {
            m_logger.LogTrace($"ImportCallbackHandler.UpdateBindings");
            ExecuteMethodAsync("updateBindings", JsonConvert.SerializeObject(bindings));
        }

        public void ShowErrorMessage(string message)
        {
            m_logger.LogTrace($"ImportCallbackHandler.ShowErrorMessage('{message}')");
            ExecuteMethodAsync("showErrorMessage", message);
        }

        public async Task<UserChosenOption> CanOverwriteExistingFile(string fileName)
        {
            m_logger.LogTrace($"ImportCallbackHandler.CanOverwriteExistingFile('{fileName}'");
            return await ExecuteInteractive("canOverwriteExistingFile", fileName).ConfigureAwait(false);
        }

        public async Task<UserChosenOption> CanSkipConflictingPackageItems(string fileNameToSkip, string conflictingDocumentFileName)
        {
            m_logger.LogTrace($"ImportCallbackHandler.CanSkipConflictingPackageItems('{fileNameToSkip}', '{conflictingDocumentFileName}')");
            return  await ExecuteInteractive("canSkipConflictingPackageItems", fileNameToSkip, conflictingDocumentFileName).ConfigureAwait(false);
        }

        public async Task<UserChosenOption> CanCreateNewVersionsOnConflict(string versionPrefix, bool allowReject)
        {
            m_logger.LogTrace($"ImportCallbackHandler.CanCreateNewVersionsOnConflict('{versionPrefix}', {allowReject})");
            return await ExecuteInteractive("canCreateNewVersionsOnConflict", versionPrefix, allowReject).ConfigureAwait(false);
        }

        public async Task ShowImportWarnings(IList<ImportWarningWithFiles> warningList)
        {
            m_logger.LogTrace($"ImportCallbackHandler.ShowImportWarnings");
            // The chosen option is discarded. Only the page's acknowledgement through Resume is
            // awaited.
            await ExecuteInteractive("showImportWarnings", JsonConvert.SerializeObject(warningList)).ConfigureAwait(false);
        }

        void Dispose(bool disposing)
        {
            // The finalizer path does nothing. Unregistering from the script and disposing the
            // event happen only on an explicit Dispose.
            if (disposing)
            {
                UnregisterInstance();
                m_waitForUserEvent.Dispose();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        public void Resume(UserChosenOption selectedPath)
        {
            // The choice is stored before Set, so the waiting thread reads the new value once it
            // wakes.
            m_lastUserChoice = selectedPath;
            m_waitForUserEvent.Set();
        }

        readonly IJavascriptSafeExecutor m_jsExecutor;
        readonly EventWaitHandle m_waitForUserEvent = new ManualResetEvent(true);
        readonly ILogger m_logger;

        /// <summary>
        /// Cancel is the value returned if Resume has never been called.
        /// </summary>
        UserChosenOption m_lastUserChoice = UserChosenOption.Cancel;
    }

}
