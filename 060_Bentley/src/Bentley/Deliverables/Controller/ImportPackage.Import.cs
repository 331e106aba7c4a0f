/*
 * Runs a package import from start to end. It gathers the package documents, sorts out the ones
 * imported before, and asks the user about overwrites. It then checks the new documents for name
 * conflicts inside the package and in the storage, decides which ones become new versions, and
 * asks a single version-conflict question. Next it downloads and imports the remaining files under
 * one progress control, scans their references, writes the file bindings and finishes the import.
 * The action field of each MergedImportInfo, which the steps set one after another, decides what
 * is downloaded. Cancel flags travel as pointers so that helpers can set them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Bentley.Deliverables.Common;

namespace Bentley.Deliverables.Controller
{
    public partial class ImportPackage
    {
        /// <summary>
        /// Imports the documents of the import source into the document storage: checks what was imported before,
        /// asks about overwrites and version conflicts, downloads the files, imports them, restores their references
        /// and finishes the import (locking, bindings, the messages of the skipped documents).
        /// </summary>
        public unsafe ImportResult Import()
        {
            // A null or empty document list counts as a cancelled import, and nothing is shown or
            // written.
            var docs = m_importSource.CollectDocumentsToImport(m_documentStorage);
            if (null == docs || 0 == docs.Count)
            {
                return ImportResult.Cancelled;
            }

            // These lists of file names are shown in the final dialog; the MergedImportInfo lists
            // collect the documents that still need a user choice.
            var versionedFilesToSkip = new List<string>();
            var finalFilesToSkip = new List<string>();
            var lockedFilesToSkip = new List<string>();
            var conflictingFilesToSkip = new List<string>();
            var filesToOverride = new List<MergedImportInfo>();
            var filesToChangeVersion = new List<MergedImportInfo>();
            var filesToCheckForSatellites = new List<Guid>();
            var conflictingDocumentsInPackage = new List<MergedImportInfo>();

            // Fills the skip and overwrite lists and returns the merged list that every later step
            // works on.
            var merged = CheckPreviouslyImportedDocuments(docs, versionedFilesToSkip, filesToOverride, finalFilesToSkip, lockedFilesToSkip);

            foreach (var info in filesToOverride)
            {
                // The question is asked once per file, and Cancel aborts the whole import before
                // anything is downloaded.
                var option = FileOverwriteSelection(info.GetFileName());
                if (UserChosenOption.Cancel == option)
                {
                    return ImportResult.Cancelled;
                }
                info.action = UserChosenOption.Overwrite == option ? ImportAction.Overwrite : ImportAction.Skip;
            }
            // The list is cleared so that the second round of questions below asks only about
            // files added during the versioning step, not about ones already answered.
            filesToOverride.Clear();

            // Only documents whose action is still Default are checked for conflicts; the earlier
            // step has already decided the others.
            var newDocuments = merged.Where(d => ImportAction.Default == d.action).ToList();
            // The storage is searched only when there are new documents; a null result means no
            // storage conflict is looked for below.
            IStorageDocuments existingItems = newDocuments.Count > 0 ? FindPossibleConflictingItems(newDocuments) : null;
            var existingNamesByFolder = new Dictionary<int, ExistingNamesList>();
            foreach (var document in newDocuments)
            {
                // True means the document was settled as a conflict inside the package, so the
                // storage check is skipped for it.
                if (HandleConflictsInPackage(document, existingNamesByFolder, conflictingDocumentsInPackage))
                {
                    continue;
                }
                // Guid.Empty means no document in the storage conflicts with this one.
                Guid conflictingId = null == existingItems ? Guid.Empty : GetConflictingDocumentId(existingItems, document, conflictingFilesToSkip);
                if (Guid.Empty == conflictingId)
                {
                    continue;
                }
                // A foreach iteration variable cannot be passed by ref, so a local copy is used;
                // after the call it may point to a different document.
                var current = document;
                if (!ShouldSkipDocumentWithMultipleConflicts(ref current, merged, conflictingId, conflictingFilesToSkip))
                {
                    // False from the check means the user cancelled.
                    return ImportResult.Cancelled;
                }
                if (ImportAction.Skip == current.action)
                {
                    continue;
                }
                // True when the conflicting storage document is this document's own external id.
                bool documentAlreadyExistsAsVersion = conflictingId == current.GetExternalId();
                HandleDocumentNeedsVersioning(m_documentStorage.GetDocumentVersions(conflictingId), current, conflictingId,
                    &documentAlreadyExistsAsVersion, filesToCheckForSatellites, filesToOverride, filesToChangeVersion,
                    finalFilesToSkip, versionedFilesToSkip, lockedFilesToSkip);
            }

            // Second round of overwrite questions, for the files the versioning step added; Cancel
            // again stops before any download.
            foreach (var info in filesToOverride)
            {
                var option = FileOverwriteSelection(info.GetFileName());
                if (UserChosenOption.Cancel == option)
                {
                    return ImportResult.Cancelled;
                }
                info.action = UserChosenOption.Overwrite == option ? ImportAction.Overwrite : ImportAction.Skip;
            }

            if (filesToChangeVersion.Count > 0 || conflictingDocumentsInPackage.Count > 0)
            {
                string postfix = m_importSource.GetVersionPostfix();
                // A single question covers every version conflict: conflicts with the storage take
                // priority over conflicts inside the package when choosing which prompt to show,
                // and the answer applies to both lists.
                var option = filesToChangeVersion.Count > 0
                    ? m_importSource.OnVersionConflict(postfix, true)
                    : m_importSource.OnVersionConflictInPackage(true);
                if (UserChosenOption.Cancel == option)
                {
                    // On Cancel the package may be rejected, and that gives a different result
                    // than a plain cancel.
                    return RejectPackage() ? ImportResult.PackageRejected : ImportResult.Cancelled;
                }
                foreach (var info in filesToChangeVersion.Concat(conflictingDocumentsInPackage))
                {
                    if (UserChosenOption.Skip == option)
                    {
                        // With Skip, every document in both lists is dropped and listed as a
                        // skipped version; any other answer relabels each one with the postfix.
                        info.action = ImportAction.Skip;
                        versionedFilesToSkip.Add(info.GetFileName());
                    }
                    else
                    {
                        info.ChangeVersion(postfix);
                    }
                }
            }

            // Broken links are only reported, and the import goes on.
            if (!CheckPackageSatellites(merged, filesToCheckForSatellites))
            {
                m_importSource.ShowErrorMessageById(ImportErrorMessage.kErrorBrokenLinks);
            }

            // Documents already processed as satellites are left out, as are skipped ones.
            var toImport = merged.Where(d => ImportAction.Skip != d.action && !d.processedAsSatellite).ToList();
            var attributeErrors = new FailedAttributeState(!m_importSource.DoesRequireEnvironment());
            var fileIdToPWGuid = new Dictionary<Guid, Guid>();
            var importedFileNames = new List<string>();
            bool wasCanceled = false;
            bool processSatellites = filesToCheckForSatellites.Count > 0;

            // every file skipped: nothing to download or import, and no progress to show
            if (0 < toImport.Count)
            {
                // If the progress control is not IDisposable, the as-cast gives null; using
                // accepts null, and every later progress call is null-conditional, so the import
                // runs without progress.
                using (var progress = m_importSource.CreateProgressControl(m_importSource.GetDownloadDialogTitle()) as IDisposable)
                {
                    var handle = (IProgressControl)progress;
                    handle?.ShowProgress();
                    // Returns a map from each file's blob address or key to its downloaded path,
                    // and ImportFile looks files up in it.
                    var fileUrlToPath = DownloadFiles(toImport, handle, &wasCanceled);

                    ImportFile(m_importSource, m_documentStorage, toImport, fileUrlToPath, attributeErrors, fileIdToPWGuid,
                        &wasCanceled, handle, lockedFilesToSkip, finalFilesToSkip, &processSatellites);

                    // A file counts as imported only if ImportFile recorded it in fileIdToPWGuid,
                    // so failed or skipped ones are not named.
                    importedFileNames.AddRange(toImport.Where(d => fileIdToPWGuid.ContainsKey(d.GetFileId())).Select(d => d.GetFileName()));
                    // wasCanceled is read here after both the download and the import, so
                    // references are scanned knowing whether either was cancelled.
                    ScanReferences(m_importSource, m_documentStorage, handle, toImport, wasCanceled);
                }
            }

            // After a cancel no bindings are written, but FinalizeImport and the closing dialog
            // still run.
            if (!wasCanceled)
            {
                var bindings = m_importSource.GetFileBindingsCollector();
                // Without a bindings collector, the ids of the documents just imported are used.
                var documentIds = null == bindings ? fileIdToPWGuid.Values.ToArray() : bindings.GetDocumentIds();
                // ToDictionary throws on a duplicate key, so file ids must be unique among the
                // bound documents.
                var fileIdToBinding = toImport.Where(d => Guid.Empty != d.GetBindingId()).ToDictionary(d => d.GetFileId(), d => d.GetBindingId());
                m_importSource.SetFileBindings(m_documentStorage.GetDocumentVersionNumbers(documentIds), fileIdToBinding, fileIdToPWGuid);
            }

            FinalizeImport(m_importSource, m_documentStorage, toImport, importedFileNames, attributeErrors, wasCanceled);
            m_importSource.ShowDialogAfterImport(finalFilesToSkip, versionedFilesToSkip, lockedFilesToSkip, conflictingFilesToSkip);
            // A cancel during download or import reports Cancelled even though some files may
            // already have been imported and finalized.
            return wasCanceled ? ImportResult.Cancelled : ImportResult.Imported;
        }

        /// <summary>
        /// Downloads the files of the given documents under a new progress step and a cancellation
        /// token registered with the import source. A cancel, thrown as OperationCanceledException
        /// or as an AggregateException made only of such exceptions, sets *wasCanceled; any other
        /// exception propagates. The token is removed and the step is ended in every case.
        /// </summary>
        private unsafe Dictionary<string, string> DownloadFiles(List<MergedImportInfo> docs, IProgressControl progress, bool* wasCanceled)
        {
            var fileUrlToPath = new Dictionary<string, string>();
            // the import source downloads each file under its name: the descriptor carries it as its Path
            var descriptors = docs.Select(d => WithPath(d.GetFileDescriptor(), d.GetFileName())).Where(d => null != d).ToList();
            if (0 == descriptors.Count)
            {
                // With nothing to download the map stays empty, and ImportFile then marks each
                // document with a missing path as an error.
                return fileUrlToPath;
            }
            // The total counts every document, including those without a descriptor, so the bar
            // may not reach it.
            long totalSize = docs.Sum(d => d.GetFileSize());
            Guid stage = null == progress ? Guid.Empty : progress.StartNextStep("Download", totalSize);
            Guid token = m_importSource.RegisterCancellationToken();
            var listener = new DownloadProgress(m_importSource, token, progress, stage, docs);
            try
            {
                // Lets a cancel from the progress control reach the import source through
                // DownloadProgress.SetCanceled.
                progress?.SetCancellationListener(listener);
                m_importSource.DownloadFiles(descriptors, fileUrlToPath, token, listener);
            }
            catch (OperationCanceledException)
            {
                *wasCanceled = true;
            }
            catch (AggregateException e) when (e.InnerExceptions.All(x => x is OperationCanceledException))
            {
                *wasCanceled = true;
            }
            finally
            {
                // Runs on success, on cancel and on any other exception, so the token never stays
                // registered.
                m_importSource.RemoveCancellationToken(token);
                progress?.EndStep(stage);
            }
            *wasCanceled |= null != progress && progress.WasCanceled();
            // A cancel seen only by the progress control, with no exception, is also reported
            // through the flag.
            return fileUrlToPath;
        }

        /// <summary>
        /// Fills in Path only when it is null and returns the same object; a null descriptor passes
        /// through as null.
        /// </summary>
        private static FileDescriptor WithPath(FileDescriptor descriptor, string fileName)
        {
            if (null != descriptor && null == descriptor.Path)
            {
                descriptor.Path = fileName;
            }
            return descriptor;
        }

        /// <summary>
        /// Imports the downloaded files one by one in list order. For each document it finds its
        /// local path, creates a new version first when the action asks for one and imports into
        /// that version as an update, and then records the file id to document id pair and the
        /// binding, refreshes the target project and advances the progress. Failures set
        /// attributeErrors.HasErrors and move on to the next document.
        /// </summary>
        static unsafe void ImportFile(IImportSource importSource, IDocumentStorage documentStorage, List<MergedImportInfo> docs,
            Dictionary<string, string> fileUrlToPath,
            FailedAttributeState attributeErrors,
            Dictionary<Guid, Guid> fileIdToPWGuid,
            bool* wasCanceled,
            IProgressControl handle,
            List<string> lockedDocsSkip,
            List<string> finalDocsSkip,
            bool* processSatellites,
            IRelationCollector relationCollector)
        {
            if (*wasCanceled)
            {
                // After a cancel during download nothing is imported and no progress step is
                // started.
                return;
            }
            long totalSize = docs.Sum(d => d.GetFileSize());
            Guid stage = null == handle ? Guid.Empty : handle.StartNextStep("Import", totalSize);
            long done = 0;
            foreach (var doc in docs)
            {
                // Cancel is checked only between documents; a document that is already importing
                // finishes first.
                if (null != handle && handle.WasCanceled())
                {
                    *wasCanceled = true;
                    break;
                }
                var descriptor = doc.GetFileDescriptor();
                // The key is BlobAddress, or GetKey() when there is no BlobAddress; a document
                // that was not downloaded counts as an error.
                if (null == descriptor || !fileUrlToPath.TryGetValue(descriptor.BlobAddress ?? descriptor.GetKey(), out string path))
                {
                    attributeErrors.HasErrors = true;
                    continue;
                }

                bool updateExisting = ImportAction.Overwrite == doc.action;
                if (ImportAction.CreateNewVersion == doc.action)
                {
                    // The VersionOf document's external id is read now, so it is the id that
                    // document holds at this point in the loop.
                    Guid originalId = null != doc.VersionOf ? doc.VersionOf.GetExternalId() : doc.originalID;
                    // Without an original id no version is created, and the document is reported
                    // as access denied and skipped.
                    Guid versionId = Guid.Empty == originalId ? Guid.Empty : documentStorage.CreateNewVersion(importSource, originalId, doc.Version, relationCollector);
                    if (Guid.Empty == versionId)
                    {
                        importSource.ShowErrorMessageById(ImportErrorMessage.kErrorAccessDeniedNewVerion);
                        continue;
                    }
                    // Points the file info and the bindings collector at the new version, so the
                    // import below updates that version.
                    doc.SetVersionDocumentId(versionId);
                    updateExisting = true;
                }

                // Any status other than Imported leaves the document out of fileIdToPWGuid, so it
                // counts neither as imported nor as bound.
                if (ImportStatus.Imported != documentStorage.ImportDocument(importSource, doc, updateExisting, path, attributeErrors))
                {
                    attributeErrors.HasErrors = true;
                    continue;
                }
                fileIdToPWGuid[doc.GetFileId()] = doc.GetExternalId();
                if (Guid.Empty != doc.GetBindingId())
                {
                    doc.SetBindingDocumentId(importSource, doc.GetExternalId());
                }
                importSource.RefreshProject(doc.GetTargetFolderId());
                // Progress counts only imported documents; with files of 10 and 30 bytes where the
                // first fails, the bar ends at 30 of 40.
                done += doc.GetFileSize();
                handle?.SetProgress(stage, done, totalSize);
                handle?.ResetForNext();
            }
            handle?.EndStep(stage);
        }

        /// <summary>Hands the download's progress to the progress control, and its cancellation to the import source.</summary>
        private class DownloadProgress : IFileProgressCallback, ICancellationListener
        {
            private readonly IImportSource m_importSource;
            private readonly Guid m_token;
            private readonly IProgressControl m_progress;
            private readonly Guid m_stage;
            private readonly long m_totalSize;
            /// <summary>
            /// Latest byte count for each file URI, so repeated reports for one file replace its
            /// count instead of adding to it.
            /// </summary>
            private readonly Dictionary<string, long> m_bytesByFile = new Dictionary<string, long>();

            internal DownloadProgress(IImportSource importSource, Guid token, IProgressControl progress, Guid stage, List<MergedImportInfo> docs)
            {
                m_importSource = importSource;
                m_token = token;
                m_progress = progress;
                m_stage = stage;
                m_totalSize = docs.Sum(d => d.GetFileSize());
            }

            public void Progress(string fileUri, long bytesDownloaded, long filesTotal)
            {
                long sent;
                // The lock keeps the dictionary and its sum consistent if downloads report from
                // more than one thread.
                lock (m_bytesByFile)
                {
                    m_bytesByFile[fileUri] = bytesDownloaded;
                    // Example: file a reports 100 and then 250, and file b reports 50, so sent is
                    // 300, not 400.
                    sent = m_bytesByFile.Values.Sum();
                }
                // Math.Max keeps the total from dropping below what was sent: 300 sent against 200
                // expected shows as 300 of 300.
                m_progress?.SetProgress(m_stage, sent, Math.Max(sent, m_totalSize));
            }

            public void SetCanceled()
            {
                // Marks the registered token as cancelled in the import source.
                m_importSource.SetCancellationTokenCancelled(m_token);
            }
        }
    }
}
