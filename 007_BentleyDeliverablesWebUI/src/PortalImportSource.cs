/*
 * Supplies the import engine with package attachments to bring from the portal into a chosen
 * folder. User prompts, errors and progress all go through the import callback handler. The
 * constructor prepares a revision resolver from the attachments' binding ids.
 * CollectDocumentsToImport then checks the target folder and wraps each attachment, DownloadFiles
 * fetches the blobs in parallel into a temporary directory made on first need, and SetFileBindings
 * pushes version numbers into the bindings collector handed out earlier. CompleteImport or
 * EnsureFinished reports the end a single time, and Dispose releases the temporary directory.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using Bentley.Deliverables.Common;
using Bentley.Deliverables.Gateway;
using Bentley.Deliverables.Gateway.Helpers;
using Bentley.Deliverables.Storage;
using Bentley.Deliverables.WebUI.Handlers;
using Bentley.Deliverables.WebUI.JSCommunicationData.CallbackFromJS;

namespace Bentley.Deliverables.WebUI
{
    internal class PortalImportSource : IImportSource, IDisposable
    {
        private readonly bool m_isSubmittal;
        /// <summary>
        /// When false the import counts as a background task, and file-overwrite questions are
        /// answered with Skip instead of asking the user.
        /// </summary>
        private readonly bool m_invokedManually;
        private readonly PackageImportData m_importData;
        private PortalFileBindingsCollector m_bindingsCollector;
        private readonly ImportFolder m_importFolder;
        private readonly ImportCallbackHandler m_callbackHandler;
        private bool m_isFinished;
        /// <summary>
        /// Interlocked.Increment returns the new value, so the first downloaded file is numbered 2.
        /// </summary>
        private int m_nextFileIndex = 1;
        /// <summary>
        /// Maps a relative attachment path to the id of the matching subfolder under the target
        /// folder.
        /// </summary>
        private Func<string, int> m_ensureSubfolderCallback;
        private TemporaryDirectory m_tempFolder;

        public PortalImportSource(bool isSubmittal, bool invokedManually, PackageImportData importData,
            ImportFolder importFolder, ImportCallbackHandler callbackHandler, Func<string, int> ensureSubfolderCallback)
        {
            m_isSubmittal = isSubmittal;
            m_invokedManually = invokedManually;
            m_importData = importData;
            m_importFolder = importFolder;
            m_callbackHandler = callbackHandler;
            m_ensureSubfolderCallback = ensureSubfolderCallback;
            // A single progress control is shared by every wrapper that CreateProgressControl
            // returns.
            ProgressControl = new PortalProgressControl(m_callbackHandler);
            RevisionResolver = DocumentRevisionResolver.Create(CollectBindingGuids(m_importData.Attachments), true);
        }

        internal PortalProgressControl ProgressControl { get; }

        public void OnImported()
        {
        }

        public List<IImportFileInfo> CollectDocumentsToImport(IDocumentStorage documentStorage)
        {
            // A non-positive id means no usable folder was resolved. The folder's own error text
            // wins over the generic access-denied message, and an empty list cancels the import.
            if (m_importFolder.TargetFolderId <= 0)
            {
                if (!string.IsNullOrEmpty(m_importFolder.Error))
                {
                    ShowErrorMessage(m_importFolder.Error);
                }
                else
                {
                    ShowErrorMessageById(ImportErrorMessage.kErrorFolderAccessDenied);
                }
                return new List<IImportFileInfo>();
            }

            // The target folder is reported before the attachments are wrapped. Wrapping each one
            // can call the subfolder callback.
            m_callbackHandler.SetTargetFolder(m_importFolder.TargetFolderGuid, m_importFolder.TargetFolderPath);
            var result = m_importData.Attachments.Select(CreateFileInfo).ToList();

            // One unresolved subfolder aborts the whole import, so no files are imported at all
            // rather than only some.
            if (result.Any(x => x.GetTargetFolderId() <= 0))
            {
                ShowErrorMessageById(ImportErrorMessage.kErrorFolderAccessDenied);
                return new List<IImportFileInfo>();
            }
            return result;
        }

        private DocumentRevisionResolver RevisionResolver { get; }

        private static IEnumerable<Guid> CollectBindingGuids(IEnumerable<PackageAttachment> attachments)
        {
            // Attachments without an extractable binding give null and are dropped. Only the
            // DocumentId of each found binding reaches the revision resolver.
            return attachments.Select(x => CloudImportFileInfo.ExtractBindingId(x.Bindings)).Where(x => x != null).Select(x => x.DocumentId);
        }

        private IImportFileInfo CreateFileInfo(PackageAttachment file)
        {
            // Each file takes its subfolder id at creation time, along with the resolver shared by
            // all files.
            return new CloudImportFileInfo(GetTargetSubFolderId(file.Path), file, RevisionResolver);
        }

        public bool CanCreateVersions()
        {
            return false;
        }

        public bool IsGuestUser()
        {
            return false;
        }

        public bool IsBackgroundTask()
        {
            return !m_invokedManually;
        }

        public string GetVersionPostfix()
        {
            // A missing postfix becomes an empty string, so callers never get null.
            return m_importData.VersionPostfix ?? "";
        }

        public int GetTargetFolderId()
        {
            return m_importFolder.TargetFolderId;
        }

        public int GetTargetSubFolderId(string path)
        {
            // This parent id is only returned when the path is empty. Otherwise the callback
            // decides the folder.
            var parentFolderId = GetTargetFolderId();

            if (string.IsNullOrEmpty(path))
            {
                return parentFolderId;
            }

            return m_ensureSubfolderCallback.Invoke(path);
        }

        public bool ShouldLockDocuments()
        {
            return false;
        }

        public int GetDownloadDialogTitle()
        {
            return 0; // No data in Portal
        }

        public void SetFileBindings(Dictionary<Guid, int> docIdToSequenceNo, Dictionary<Guid, Guid> fileIdToBindingGuid, Dictionary<Guid, Guid> fileIdToExternalId)
        {
            // Nothing is done if GetFileBindingsCollector was never called, because then there are
            // no bindings to update.
            if (m_bindingsCollector == null)
            {
                return;
            }

            var bindingsValues = m_bindingsCollector.BindingsByFileId.Values;

            foreach (var bindingInfo in bindingsValues)
            {
                int seqNumber;
                // A binding takes a version number only when its ExternalId is a key in the
                // sequence map. Other bindings keep their VersionNo and are still sent on.
                if (docIdToSequenceNo.TryGetValue(bindingInfo.ExternalId, out seqNumber))
                {
                    bindingInfo.VersionNo = seqNumber;
                }
            }
            m_callbackHandler.UpdateBindings(bindingsValues);
        }

        public void DownloadFiles(IEnumerable<FileDescriptor> filesToDownload, Dictionary<string, string> filePaths, Guid cancellationToken, IFileProgressCallback progressCallback)
        {
            // If the registry returns null for the id, downloads run without cancellation.
            var token = CancellationTokens.Get(cancellationToken) ?? CancellationToken.None;
            // At most ten downloads run at once. Once the token is cancelled, Parallel.ForEach
            // starts no new items and throws OperationCanceledException, and download failures
            // come back as an AggregateException.
            Parallel.ForEach(filesToDownload, new ParallelOptions {MaxDegreeOfParallelism = 10, CancellationToken = token}, descriptor =>
            {
                var uri = descriptor.BlobAddress;
                var fileName = descriptor.Path;
                // Each worker blocks on its own download, so the ForEach returns only after every
                // started file is written.
                var path = DownloadFile(uri, fileName, progressCallback, token).Result;
                // Workers add results at the same time, and Dictionary is not thread-safe. The map
                // is keyed by blob address, and the value is the local path.
                lock (filePaths)
                {
                    filePaths[uri] = path;
                }
            });
        }

        private async Task<string> DownloadFile(string uri, string fileName, IFileProgressCallback progressCallback, CancellationToken token)
        {
            var path = GetTempPath(fileName);
            var logScope = new LogScope($"{nameof(PortalImportSource)}");
            using (logScope)
            {
                // The progress callback is optional. Each report is tagged with the blob address,
                // so parallel files stay apart.
                await DownloadFromCloud.DownloadBlobAsync(logScope.Start(nameof(DownloadFile)), uri, path, (bytes, total) => progressCallback?.Progress(uri, bytes, total), token).ConfigureAwait(false);
                return path;
            }
        }

        private string GetTempPath(string name)
        {
            // Parallel downloads can reach this together. The lock makes sure only one temporary
            // directory gets created.
            lock (this)
            {
                m_tempFolder = m_tempFolder ?? TemporaryDirectory.Create();
            }

            // Every run of backslash, tilde, hash, percent, ampersand, star, braces, slash, colon,
            // angle brackets, question mark, pipe, quote or underscore turns into one underscore.
            var badFileNameCharRegex = "([\\\\~#%&*{}/:<>?|\"_])+";
            var fileNumber = Interlocked.Increment(ref m_nextFileIndex);
            var newName = Regex.Replace(name, badFileNameCharRegex, "_");
            // A running number is inserted before the extension. "a/b:c.pdf", taking number 2,
            // becomes "a_b_c (2).pdf", so attachments with the same name do not clash.
            newName = $"{Path.GetFileNameWithoutExtension(newName)} ({fileNumber}){Path.GetExtension(newName)}";
            return m_tempFolder.GenerateUniqueFilePath(newName);
        }

        public bool DoesRequireEnvironment()
        {
            return false;
        }

        public IFileBindingsCollector GetFileBindingsCollector()
        {
            // Created on first request. SetFileBindings later works on this same instance.
            return m_bindingsCollector ?? (m_bindingsCollector = new PortalFileBindingsCollector());
        }

        public bool RejectPackage()
        {
            return false;
        }

        public Guid RegisterCancellationToken()
        {
            return CancellationTokens.Register();
        }

        public void RemoveCancellationToken(Guid cancellationTokenId)
        {
            CancellationTokens.Remove(cancellationTokenId);
        }

        public void SetCancellationTokenCancelled(Guid cancellationTokenId)
        {
            CancellationTokens.Cancel(cancellationTokenId);
        }

        public UserChosenOption DoOverwriteFile(string file)
        {
            // Manual runs wait for the user's answer. Background runs skip existing files without
            // asking.
            return m_invokedManually ? m_callbackHandler.CanOverwriteExistingFile(file).Result : UserChosenOption.Skip;
        }

        public bool CanSkipConflictingPackageItem(string fileName, string conflictingDocumentFileName)
        {
            // Returns true only when the handler answers Overwrite. Skip or any other answer gives
            // false.
            return m_callbackHandler.CanSkipConflictingPackageItems(fileName, conflictingDocumentFileName).Result == UserChosenOption.Overwrite;
        }

        public UserChosenOption OnVersionConflict(string versionPostfix, bool allowReject)
        {
            return m_callbackHandler.CanCreateNewVersionsOnConflict(versionPostfix, allowReject).Result;
        }

        public UserChosenOption OnVersionConflictInPackage(bool allowReject)
        {
            // A null postfix tells the handler that the conflict is inside the package itself.
            return m_callbackHandler.CanCreateNewVersionsOnConflict(null, allowReject).Result;
        }

        public void ShowErrorMessage(string errorMessage)
        {
            m_callbackHandler.ShowErrorMessage(errorMessage);
        }

        public void ShowErrorMessageById(ImportErrorMessage errorMessageId)
        {
            // Each known id is matched to a localized resource string. Ids not listed throw
            // ArgumentOutOfRangeException.
            switch (errorMessageId)
            {
                case ImportErrorMessage.kErrorAccessDeniedImport:
                    ShowErrorMessage(Properties.Resources.ImportError_ImportAccessDenied);
                    break;
                case ImportErrorMessage.kErrorAccessDeniedNewVerion:
                    ShowErrorMessage(Properties.Resources.ImportError_VersionAccessDenied);
                    break;
                case ImportErrorMessage.kErrorAccessDeniedFinalStatus:
                    ShowErrorMessage(Properties.Resources.ImportError_SetFinalStatusError);
                    break;
                case ImportErrorMessage.kErrorAccessDeniedSetFinalStatus:
                    ShowErrorMessage(Properties.Resources.ImportError_NoFinalStatusAccess);
                    break;
                case ImportErrorMessage.kErrorBrokenLinks:
                    ShowErrorMessage(Properties.Resources.ImportError_BrokenSatellites);
                    break;
                case ImportErrorMessage.kErrorVersionTooLong:
                    ShowErrorMessage(Properties.Resources.ImportError_VersionTooLong);
                    break;
                case ImportErrorMessage.kErrorMissingMetadataMapping:
                    ShowErrorMessage(Properties.Resources.ImportError_AttributesNotMapped);
                    break;
                case ImportErrorMessage.kErrorNoBindedEnvironment:
                    ShowErrorMessage(Properties.Resources.ImportError_NoEnvironment);
                    break;
                case ImportErrorMessage.kErrorFolderAccessDenied:
                    ShowErrorMessage(Properties.Resources.ImportError_FolderAccessDenied);
                    break;
                default:
                    throw new ArgumentOutOfRangeException(nameof(errorMessageId), errorMessageId, null);
            }
        }

        public void ShowDialogAfterImport(List<string> finalDocsSkip, List<string> versionedDocsSkip, List<string> lockedDocsSkip, List<string> conflictingDocsSkip)
        {
            // Warnings are built in a fixed order: final status, locked version, locked file,
            // conflict. Empty lists are left out.
            var warnings = new List<ImportWarningWithFiles>();
            if (finalDocsSkip.Any())
            {
                warnings.Add(new ImportWarningWithFiles()
                {
                    Type = ImportWarningType.FinalStatus,
                    FileNames = finalDocsSkip
                });
            }

            if (versionedDocsSkip.Any())
            {
                warnings.Add(new ImportWarningWithFiles()
                {
                    Type = ImportWarningType.LockedVersion,
                    FileNames = versionedDocsSkip
                });
            }

            if (lockedDocsSkip.Any())
            {
                warnings.Add(new ImportWarningWithFiles()
                {
                    Type = ImportWarningType.LockedFile,
                    FileNames = lockedDocsSkip
                });
            }

            if (conflictingDocsSkip.Any())
            {
                warnings.Add(new ImportWarningWithFiles()
                {
                    Type = ImportWarningType.Conflict,
                    FileNames = conflictingDocsSkip
                });
            }

            // When nothing was skipped, no warning dialog is shown at all.
            if (!warnings.Any())
            {
                return;
            }

            // Blocks until the handler's warning task completes, so import does not carry on while
            // the warnings are still showing.
            m_callbackHandler.ShowImportWarnings(warnings).ConfigureAwait(false).GetAwaiter().GetResult();
        }

        public void ShowFailedAttributeImportDlg(HashSet<string> invalidValueAttributes, List<string> invalidValueFiles,
            HashSet<string> missingRequiredAttributes, List<string> missingRequiredFiles,
            HashSet<string> missingAttributes, List<string> missingAttributeFiles,
            Dictionary<string, string> documentsWithErrors)
        {
        }

        public bool CompleteImport(List<string> importedFileNames)
        {
            // The imported names are reported with the target folder before finishing. The method
            // always returns true.
            m_callbackHandler.OnShowImportFolder(m_importFolder.TargetFolderGuid, importedFileNames);
            EnsureFinished();
            return true;
        }

        public void EnsureFinished()
        {
            // The flag makes OnFinishImport fire at most once, whether it comes from
            // CompleteImport or a direct call.
            if (m_isFinished)
            {
                return;
            }
            m_isFinished = true;

            m_callbackHandler.OnFinishImport();
        }

        public IProgressControl CreateProgressControl(int dialogTitleId)
        {
            // The title id is ignored. The type is Submit or Import depending on the constructor
            // flag.
            return new ProjectWiseProgressControl(ProgressControl, m_isSubmittal ? ImportDownloadType.Submit : ImportDownloadType.Import);
        }

        public void RefreshProject(int projectId)
        {
            return;
        }

        public void Dispose()
        {
            m_tempFolder?.Dispose();
        }
    }
}
