using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Bentley.Deliverables.Common;

namespace Bentley.Deliverables.Controller
{
    public partial class ImportPackage : System.IDisposable
    {
        IDocumentStorage m_documentStorage;
        IImportSource m_importSource;
        enum FileImportResult
        {
            Success,
            Skip,
            Cancel,
        };

        public ImportPackage(IImportSource importSource, IDocumentStorage documentStorage)
        {
            m_documentStorage = documentStorage;
            m_importSource = importSource;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        bool RejectPackage()
        {
            return m_importSource.RejectPackage();
        }
        unsafe static void ImportFile(IImportSource importSource, IDocumentStorage documentStorage, List<MergedImportInfo> docs,
            Dictionary<string, string> fileUrlToPath,
            FailedAttributeState attributeErrors,
            Dictionary<Guid, Guid> fileIdToPWGuid,
            bool*
            wasCanceled,
            IProgressControl handle,
            List<string> lockedDocsSkip,
            List<string> finalDocsSkip,
            bool* processSatellites)
        {
            var relationCollector = documentStorage.CreateRelationCollector();
            try
            {
                ImportFile(importSource, documentStorage, docs, fileUrlToPath, attributeErrors, fileIdToPWGuid,
                    wasCanceled, handle,
                    lockedDocsSkip,
                    finalDocsSkip,
                    processSatellites,
                    relationCollector);
            }
            finally
            {
                documentStorage.DestroyRelationCollector(relationCollector);
            }
        }

        [return: MarshalAs(UnmanagedType.U1)]
        unsafe bool CheckPackageSatellites(List<MergedImportInfo> docs, List<Guid> filesToCheckForSatellites)
        {
            if ((null != filesToCheckForSatellites) && (0 != filesToCheckForSatellites.Count))
            {
                var satelliteList = new HashSet<Tuple<int, string>>();
                foreach (var file in filesToCheckForSatellites)
                {
                    IStorageDocuments satelliteDocuments = m_documentStorage.SelectSatelliteDocuments(file);
                    if (null != satelliteDocuments)
                    {
                        for (uint index = 0; index < satelliteDocuments.GetCount(); ++index)
                        {
                            satelliteList.Add(new Tuple<int, string>(satelliteDocuments.GetProjectId(index),
                                satelliteDocuments.GetDocumentFileName(index)));
                        }
                    }
                }
                if (0 == satelliteList.Count)
                {
                    return true;
                }
                foreach (var importInfo in docs)
                {
                    var key = new Tuple<int, string>(importInfo.GetTargetFolderId(), importInfo.GetFileName());
                    if (satelliteList.Contains(key))
                    {
                        importInfo.processedAsSatellite = true;
                        satelliteList.Remove(key);
                    }
                }
                return 0.Equals(satelliteList.Count);
            }
            return true;
        }

        static internal void ScanReferences(IImportSource importSource, IDocumentStorage documentStorage, IProgressControl hProgressDlg, List<MergedImportInfo> docs, [MarshalAs(UnmanagedType.U1)] bool wasCanceled)
        {
            if (wasCanceled)
            {
                return;
            }
            List<Guid> filesToCheck = new List<Guid>();
            foreach (MergedImportInfo mergedImportInfo in docs)
            {
                Guid externalId = mergedImportInfo.GetExternalId();
                if (Guid.Empty != externalId)
                {
                    Guid importId = mergedImportInfo.GetExternalId();
                    filesToCheck.Add(importId);
                }
            }
            documentStorage.RestoreReferences(hProgressDlg, importSource.GetTargetFolderId(), filesToCheck);
        }
        static internal void FinalizeImport(IImportSource importSource, IDocumentStorage documentStorage, List<MergedImportInfo> docs, List<string> docsToImportFileNames, FailedAttributeState attributeErrors, [MarshalAs(UnmanagedType.U1)] bool wasCanceled)
        {
            if (wasCanceled) {
                return;
            }

            if (attributeErrors.HasErrors)
            {
                if (0 < attributeErrors.InvalidValueFiles.Count || 0 < attributeErrors.MissingRequiredFiles.Count ||
                    0 < attributeErrors.MissingAttributes.Count || 0 < attributeErrors.WrongDocumentCodeErrors.Count)
                {
                    importSource.ShowFailedAttributeImportDlg(attributeErrors.InvalidValueAttributes,
                            attributeErrors.InvalidValueFiles,
                            attributeErrors.MissingRequiredAttributes,
                            attributeErrors.MissingRequiredFiles,
                            attributeErrors.MissingAttributes,
                            attributeErrors.MissingAttributeFiles,
                            attributeErrors.WrongDocumentCodeErrors);
                }
                else
                {
                    importSource.ShowErrorMessageById(ImportErrorMessage.SOME_ITEMS_COULD_NOT_IMPORT);
                }
            }
            else if (!attributeErrors.HasEnvironment)
            {
                importSource.ShowErrorMessageById(ImportErrorMessage.ITEMS_HAVE_NO_ENVIRONMENT);
            }

            if (importSource.ShouldLockDocuments())
            {
                List<IImportFileInfo> importDocuments = new List<IImportFileInfo>();
                foreach(MergedImportInfo info in docs)
                {
                    IImportFileInfo importInfo = info;
                    if ((ImportAction.Skip != info.action) && !info.isSatellite)
                    {
                        importDocuments.Add(importInfo);
                    }
                }
                documentStorage.LockDocuments(importSource, importDocuments);
            }
            importSource.CompleteImport(docsToImportFileNames);
        }
        internal List<MergedImportInfo> CheckPreviouslyImportedDocuments(
            List<IImportFileInfo> docs,
            List<string> versionedFilesToSkip_Names,
            List<MergedImportInfo> filesToOverride,
            List<string> FinalFilesToSkip_Names,
            List<string> lockedFilesToSkip_Names)
        {
            var returnList = new List<MergedImportInfo>();
            var idsToLookup = new List<Guid>(docs.Count);

            foreach (IImportFileInfo di in docs)
            {
                var id = di.GetExternalId();
                if (Guid.Empty != id)
                {
                    idsToLookup.Add(id);
                }
            }
            var getList = m_documentStorage.CollectDocumentPrimaryVersions(idsToLookup.ToArray());
            
            foreach (var cloudDoc in docs)
            {
                var info = CheckPreviouslyImportedInfo(cloudDoc, getList, versionedFilesToSkip_Names, filesToOverride, FinalFilesToSkip_Names, lockedFilesToSkip_Names);
                returnList.Add(info);
            }

            return returnList;
        }
        internal MergedImportInfo CheckPreviouslyImportedInfo(
            IImportFileInfo cloudDocument,
            Dictionary<Guid, DocumentVersionInfo> documentsInPW,
            List<string> versionedFilesToSkip_Names,
            List<MergedImportInfo> filesToOverride,
            List<string> FinalFilesToSkip_Names,
            List<string> lockedFilesToSkip_Names)
        {
            var info = new MergedImportInfo(m_documentStorage, cloudDocument, m_importSource.GetFileBindingsCollector());
            var currentId = cloudDocument.GetExternalId();
            if (Guid.Empty == currentId)
            {
                return info;
            }

            if (!documentsInPW.ContainsKey(currentId))
            {
                return info;
            }

            if (m_importSource.IsBackgroundTask())
            {
                info.action = ImportAction.Skip;
                return info;
            }
            var versionTipInfo = documentsInPW[currentId];
            if (m_importSource.CanCreateVersions())
            {
                info.SetTargetFolderId(versionTipInfo.ProjectId);
                return info;
            }

			var rootID = versionTipInfo.PrimaryDocumentId;
            if (Guid.Empty != rootID)
            {
                versionedFilesToSkip_Names.Add(info.GetFileName());
                info.action = ImportAction.Skip;
                return info;
            }

            DocumentLockedStatus lockStatus = versionTipInfo.LockedStatus;
            if (lockStatus == DocumentLockedStatus.FinalStatus)
            {
                info.action = ImportAction.Skip;
                FinalFilesToSkip_Names.Add(info.GetFileName());
                return info;
            }
            if (lockStatus == DocumentLockedStatus.OutForEditing)
            {
                info.action = ImportAction.Skip;
                lockedFilesToSkip_Names.Add(info.GetFileName());
                return info;
            }

            filesToOverride.Add(info);
            return info;
        }
        UserChosenOption FileOverwriteSelection(string file)
        {
            return m_importSource.DoOverwriteFile(file);
        }

        IStorageDocuments FindPossibleConflictingItems(List<MergedImportInfo> documents)
        {
            var fileNamesByFolder = new Dictionary<int, HashSet<string>>();
            var documentNamesByFolder = new Dictionary<int, HashSet<string>>();

            foreach (var info in documents)
            {
                int projectId = info.GetTargetFolderId();
                if (!fileNamesByFolder.ContainsKey(projectId))
                {
                    fileNamesByFolder[projectId] = new HashSet<string>();
                }
                fileNamesByFolder[projectId].Add(info.GetFileName());

                var docName = info.GetDocumentName();
                if (!string.IsNullOrEmpty(docName))
                {
                    if (!documentNamesByFolder.ContainsKey(projectId))
                    {
                        documentNamesByFolder[projectId] = new HashSet<string>();
                    }
                    documentNamesByFolder[projectId].Add(docName);
                }

            }

            return m_documentStorage.FindPossibleConflictingItems(fileNamesByFolder, documentNamesByFolder);
        }
        [return: MarshalAs(UnmanagedType.U1)]
        static bool HandleConflictsInPackage(MergedImportInfo currentDocument, Dictionary<int, ExistingNamesList> existingNamesByFolder, List<MergedImportInfo> conflictingDocumentsInPackage)
        {
            int currentTargetFolderId = currentDocument.GetTargetFolderId();
            ExistingNamesList existingNames;
            if (!existingNamesByFolder.ContainsKey(currentTargetFolderId))
            {
                existingNames = new ExistingNamesList();
                existingNamesByFolder[currentDocument.GetTargetFolderId()] = existingNames;
            }
            else
            {
                existingNames = existingNamesByFolder[currentTargetFolderId];
            }

            MergedImportInfo conflictingDocument = null;
            var docName = currentDocument.GetDocumentName();
            if (!string.IsNullOrEmpty(docName))
            {
                if (!existingNames.m_documentNames.ContainsKey(docName))
                {
                    existingNames.m_documentNames[docName] = currentDocument;
                }
                else
                {
                    conflictingDocument = existingNames.m_documentNames[docName];
                }
            }
            var fileName = currentDocument.GetFileName();
            if (!string.IsNullOrEmpty(fileName))
            {
                if (!existingNames.m_fileNames.ContainsKey(fileName))
                {
                    existingNames.m_fileNames[fileName] = currentDocument;
                }
                else
                {
                    conflictingDocument = existingNames.m_fileNames[fileName];
                }
            }

            return MakeNewVersionFromExistingPackageDocumentIfNeeded(currentDocument, conflictingDocument, conflictingDocumentsInPackage);
        }
        static Guid GetConflictingDocumentId(IStorageDocuments items, MergedImportInfo currentDocument, List<string> conflictingFilesToSkip_Names)
        {
            Guid conflictingDocumentId = Guid.Empty;
            Guid conflictingFileId = Guid.Empty;
            bool hasMultipleConflicts = false;

            string docName = currentDocument.GetDocumentName();
            string fileName = currentDocument.GetFileName();

            for (uint i = 0; i < items.GetCount(); ++i)
            {
                if (items.GetProjectId(i) == currentDocument.GetTargetFolderId())
                {
                    // check doc name
                    bool skip_item = false;
                    if (!string.IsNullOrEmpty(docName))
                    {
                        if (items.GetDocumentName(i).Equals(docName, StringComparison.InvariantCultureIgnoreCase))
                        {
                            Guid primaryDocumentId = items.GetPrimaryDocumentId(i);
                            Guid docId = items.GetDocumentId(i);
                            // the document id to check is the primary document id if there is one already, otherwise it is the normal document id
                            Guid conflictId = (primaryDocumentId != Guid.Empty) ? primaryDocumentId : docId;
                            if ((conflictingDocumentId != Guid.Empty) && (conflictingDocumentId != conflictId))
                            {
                                skip_item = true;
                            }
                            else
                            {
                                conflictingDocumentId = conflictId;
                            }
                        }
                    }

                    // check file name
                    if (items.GetDocumentFileName(i).Equals(fileName, StringComparison.InvariantCultureIgnoreCase))
                    {
                        Guid fileGuid;
                        Guid primaryDocumentId = items.GetPrimaryDocumentId(i);
                        Guid docId = items.GetDocumentId(i);
                        // the id to check is the primary document id if there is one already, otherwise it is the normal document id
                        if (primaryDocumentId != Guid.Empty)
                        {
                            fileGuid = primaryDocumentId;
                        }
                        else
                        {
                            fileGuid = docId;
                        }
                        if ((conflictingFileId != Guid.Empty) && (conflictingFileId != fileGuid))
                        {
                            hasMultipleConflicts = true;
                            break;
                        }
                        else
                        {
                            conflictingFileId = fileGuid;
                        }
                    }

                    if (skip_item)
                    {
                        hasMultipleConflicts = true;
                        break;
                    }
                    else if ((conflictingDocumentId != Guid.Empty) && (conflictingFileId != Guid.Empty) && (conflictingDocumentId != conflictingFileId))
                    {
                        hasMultipleConflicts = true;
                        break;
                    }
                }
            }
            if (hasMultipleConflicts)
            {
                conflictingFilesToSkip_Names.Add(fileName);
                currentDocument.action = ImportAction.Skip;
                return Guid.Empty;
            }

            if (Guid.Empty != conflictingDocumentId)
            {
                return conflictingDocumentId;
            }
            else
            {
                return ((Guid.Empty != conflictingFileId) ? conflictingFileId : Guid.Empty);
            }
        }
        static Guid GetVersionTipId(Guid documentId, Guid originalDocumentId)
        {
            Guid versionTipId;
            if (Guid.Empty != originalDocumentId)
            {
                versionTipId = originalDocumentId;
            }
            else
            {
                versionTipId = documentId;
            }
            return versionTipId;
        }
        [return: MarshalAs(UnmanagedType.U1)]
        static bool MakeNewVersionFromExistingPackageDocumentIfNeeded(MergedImportInfo documentToMakeVersion, MergedImportInfo conflictingDocument, List<MergedImportInfo> conflictingDocumentsInPackage)
        {
            if ((null != conflictingDocument) && (ImportAction.Skip != conflictingDocument.action))
            {
                if (!documentToMakeVersion.MakeVersionAndCheckUniqueness(conflictingDocument))
                {
                    conflictingDocumentsInPackage.Add(documentToMakeVersion);
                }
                return true;
            }
            return false;
        }
        [return: MarshalAs(UnmanagedType.U1)]
        bool ShouldSkipDocumentWithMultipleConflicts(ref MergedImportInfo currentDocument, List<MergedImportInfo> documents, Guid conflictingDocumentID, List<string> conflictingFilesToSkip_Names)
        {
            string conflictingPackageFileName = null;
            foreach (var info in documents)
            {
                if ((currentDocument != info) && (Guid.Empty != info.originalID) && (info.originalID == conflictingDocumentID))
                {
                    conflictingPackageFileName = info.GetFileName();
                    break;
                }
            }
            if (null == conflictingPackageFileName)
            {
                return true;
            }
            if (!m_importSource.CanSkipConflictingPackageItem(currentDocument.GetFileName(), conflictingPackageFileName))
            {
                return false;
            }
            conflictingFilesToSkip_Names.Add(currentDocument.GetFileName());
            currentDocument.action = ImportAction.Skip;
            return true;
        }

        static unsafe void HandleDocumentNeedsVersioning(IStorageDocuments versionDocuments,
            MergedImportInfo document,
            Guid originalDocId,
            bool* documentAlreadyExistsAsVersion,
            List<Guid> filesToCheckForSatellites,
            List<MergedImportInfo> filesToOverride,
            List<MergedImportInfo> filesToChangeVersion,
            List<string> FinalFilesToSkip_Names,
            List<string> versionedFilesToSkip_Names,
            List<string> lockedFilesToSkip_Names)
        {
            for (uint otherDocumentVersionId = 0; otherDocumentVersionId < versionDocuments.GetCount(); ++otherDocumentVersionId)
            {
                Guid docId = versionDocuments.GetDocumentId(otherDocumentVersionId);
                if (originalDocId == docId)
                {
                    if (uint.MaxValue != otherDocumentVersionId)
                    {
                        if (versionDocuments.IsSatelliteMaster(otherDocumentVersionId))
                        {
                            filesToCheckForSatellites.Add(originalDocId);
                        }
                        document.AddExistingVersion(versionDocuments.GetVersionLabel(otherDocumentVersionId));
                        document.isSatellite = versionDocuments.IsSatelliteChild(otherDocumentVersionId);
                        document.action = ImportAction.CreateNewVersion;
                        document.originalID = originalDocId;
                        if (*documentAlreadyExistsAsVersion)
                        {
                            Guid extenalId = document.GetExternalId();
                            if (originalDocId == extenalId)
                            {
                                DocumentLockedStatus status = versionDocuments.GetLockedStatus(otherDocumentVersionId);
                                if (status == DocumentLockedStatus.FinalStatus)
                                {
                                    document.action = ImportAction.Skip;
                                    FinalFilesToSkip_Names.Add(document.GetFileName());
                                }
                                else if (status == DocumentLockedStatus.OutForEditing)
                                {
                                    document.action = ImportAction.Skip;
                                    lockedFilesToSkip_Names.Add(document.GetFileName());
                                }
                                else
                                {
                                    filesToOverride.Add(document);
                                }
                            }
                            else
                            {
                                versionedFilesToSkip_Names.Add(document.GetFileName());
                                document.action = ImportAction.Skip;
                            }
                        }
                        else if (document.IsVersionEmptyOrDuplicate())
                        {
                            filesToChangeVersion.Add(document);
                        }
                    }
                    break;
                }
            }
        }
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
        }
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
