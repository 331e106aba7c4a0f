/*
 * Declares what an import controller asks of a package source. The source lists the documents to
 * import against an IDocumentStorage and answers settings such as versioning, locking, the target
 * folder and whether an environment is needed. It downloads files, answers conflict questions with
 * a UserChosenOption and shows errors and result dialogs. Cancellation is tracked by Guid ids that
 * the source registers, marks cancelled and removes.
 */
using System;
using System.Collections.Generic;

namespace Bentley.Deliverables.Common
{
    /// <summary>
    /// The source of a package import: the documents to import, the user's choices and the messages shown while
    /// the controller imports them into the document storage.
    /// </summary>
    public interface IImportSource
    {
        List<IImportFileInfo> CollectDocumentsToImport(IDocumentStorage documentStorage);

        bool CanCreateVersions();

        bool IsBackgroundTask();

        string GetVersionPostfix();

        int GetTargetFolderId();

        bool ShouldLockDocuments();

        /// <summary>
        /// The title is an int id, of the same kind that CreateProgressControl takes as
        /// dialogTitleId.
        /// </summary>
        int GetDownloadDialogTitle();

        bool DoesRequireEnvironment();

        IFileBindingsCollector GetFileBindingsCollector();

        void SetFileBindings(Dictionary<Guid, int> docIdToSequenceNo, Dictionary<Guid, Guid> fileIdToBindingGuid, Dictionary<Guid, Guid> fileIdToExternalId);

        /// <summary>
        /// Cancellation here is a Guid id, the type RegisterCancellationToken returns, not a
        /// CancellationToken; progress goes to progressCallback.
        /// </summary>
        void DownloadFiles(IEnumerable<FileDescriptor> filesToDownload, Dictionary<string, string> filePaths, Guid cancellationToken, IFileProgressCallback progressCallback);

        bool RejectPackage();

        Guid RegisterCancellationToken();

        void RemoveCancellationToken(Guid cancellationTokenId);

        void SetCancellationTokenCancelled(Guid cancellationTokenId);

        UserChosenOption DoOverwriteFile(string file);

        bool CanSkipConflictingPackageItem(string fileName, string conflictingDocumentFileName);

        UserChosenOption OnVersionConflict(string versionPostfix, bool allowReject);

        UserChosenOption OnVersionConflictInPackage(bool allowReject);

        void ShowErrorMessage(string errorMessage);

        void ShowErrorMessageById(ImportErrorMessage errorMessageId);

        void ShowDialogAfterImport(List<string> finalDocsSkip, List<string> versionedDocsSkip, List<string> lockedDocsSkip, List<string> conflictingDocsSkip);

        void ShowFailedAttributeImportDlg(HashSet<string> invalidValueAttributes, List<string> invalidValueFiles,
            HashSet<string> missingRequiredAttributes, List<string> missingRequiredFiles,
            HashSet<string> missingAttributes, List<string> missingAttributeFiles,
            Dictionary<string, string> documentsWithErrors);

        bool CompleteImport(List<string> importedFileNames);

        IProgressControl CreateProgressControl(int dialogTitleId);

        void RefreshProject(int projectId);
    }
}
