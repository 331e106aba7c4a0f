/*
 * Implements the storage's document operations on top of the DMS client. These include finding
 * documents that clash by file or document name, listing versions, importing files as new
 * documents or new versions, and reading version numbers. TryGetInternalId turns a GUID into the
 * client's project and document id pair: it checks m_documentGuidToId first, asks the client only
 * on a miss, and caches what it finds. RegisterNewDocument caches newly created documents the same
 * way. Every read goes through SelectRows, which copies a buffer's rows into ResultRow values and
 * frees the buffer. Version lists are cached per original GUID for the life of the object.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Bentley.Deliverables.Common;

namespace Bentley.Deliverables.Storage
{
    public unsafe partial class ProjectWiseDocumentStorage
    {
        private const ushort c_maxVersionLength = 64;

        /// <param name="requireValidEnvironment">Whether the target projects must have an environment.</param>
        /// <param name="forceEnvironmentAttributes">Whether attributes are always written.</param>
        public ProjectWiseDocumentStorage(bool requireValidEnvironment, bool forceEnvironmentAttributes)
        {
            m_requireValidEnvironment = requireValidEnvironment;
            m_forceEnvironmentAttributes = forceEnvironmentAttributes;
            m_api = new ProjectWiseApi();
            m_maxVersionLength = c_maxVersionLength;
            m_versionColumnLabel = "File Name";
            m_documentGuidToId = new Dictionary<Guid, AADocItem>();
            m_cachedVersionsInfo = new Dictionary<Guid, ProjectWiseGetVersionsResult>();
            m_columnDefsByTableId = new Dictionary<int, Dictionary<string, ColDef>>();
            m_applicationNameToId = new Dictionary<string, int>();
            m_departmentNameToId = new Dictionary<string, int>();
        }

        public virtual string ExtractVersion(Dictionary<string, string> attributeMap)
        {
            // Version takes precedence over Revision, and empty values count as absent. A map with
            // an empty Version and a Revision of "B" gives "B"; a map with neither gives an empty
            // string.
            return TryGet(attributeMap, "Version") ?? TryGet(attributeMap, "Revision") ?? string.Empty;
        }

        public virtual string ExtractName(Dictionary<string, string> attributeMap)
        {
            // Unlike ExtractVersion, this returns null when neither key has a value;
            // ImportDocument turns that null into an empty name.
            return TryGet(attributeMap, "Name") ?? TryGet(attributeMap, "DocumentName");
        }

        public virtual ushort GetMaxVersionFieldLength()
        {
            return m_maxVersionLength;
        }

        public virtual string GetVersionViewColumnLabel()
        {
            return m_versionColumnLabel;
        }

        public virtual string PreprocessFileName(string name)
        {
            // Returns the name unchanged; being virtual, it lets a subclass adjust file names
            // before import.
            return name;
        }

        public virtual IStorageDocuments FindPossibleConflictingItems(Dictionary<int, HashSet<string>> folderToFileNames, Dictionary<int, HashSet<string>> folderToDocumentNames)
        {
            var result = new ProjectWiseGetVersionsResult();
            // Only folders that appear in folderToFileNames are searched; a folder listed only in
            // folderToDocumentNames is skipped.
            foreach (var folder in folderToFileNames)
            {
                // A folder missing from folderToDocumentNames leaves documentNames null, and
                // Contains then matches on file names only.
                folderToDocumentNames.TryGetValue(folder.Key, out HashSet<string> documentNames);
                // Reads the folder's rows, with 0 passed as the document id, and keeps each row
                // whose file name or document name matches.
                foreach (ResultRow row in SelectRows((IntPtr)NativeMethods.aaApi_SelectDocumentDataBuffer(folder.Key, 0)))
                {
                    if (Contains(folder.Value, row.m_fileName) || Contains(documentNames, row.m_documentName))
                    {
                        result.Add(row);
                    }
                }
            }
            return result;
        }

        public virtual IStorageDocuments GetDocumentVersions(Guid originalDocId)
        {
            // The cache never expires: once a GUID's versions have been read, later calls return
            // that same result object.
            if (m_cachedVersionsInfo.TryGetValue(originalDocId, out ProjectWiseGetVersionsResult cached))
            {
                return cached;
            }
            var result = new ProjectWiseGetVersionsResult();
            // A GUID that cannot be resolved still gets an empty result, and that empty result is
            // cached too.
            if (TryGetInternalId(originalDocId, out AADocItem item))
            {
                foreach (ResultRow row in SelectRows((IntPtr)NativeMethods.aaApi_SelectDocumentDataBufferVersions(item.m_projectId, item.m_documentId)))
                {
                    result.Add(row);
                }
            }
            // The assignment stores and returns the same object, so every caller shares the cached
            // instance.
            return m_cachedVersionsInfo[originalDocId] = result;
        }

        public virtual IStorageDocuments SelectSatelliteDocuments(Guid masterDocumentId)
        {
            // The data source keeps no satellite (master/child) links.
            return new ProjectWiseGetVersionsResult();
        }

        public virtual Dictionary<Guid, int> GetDocumentVersionNumbers(Guid[] documentIds)
        {
            var numbers = new Dictionary<Guid, int>();
            foreach (Guid id in documentIds)
            {
                // If several rows come back, the last row's version number is kept; a GUID that
                // selects nothing is missing from the result.
                foreach (ResultRow row in SelectRows((IntPtr)SelectByGuid(id)))
                {
                    numbers[id] = row.m_versionNo;
                }
            }
            return numbers;
        }

        public virtual Dictionary<Guid, DocumentVersionInfo> CollectDocumentPrimaryVersions(Guid[] documentGuids)
        {
            var versions = new Dictionary<Guid, DocumentVersionInfo>();
            foreach (Guid id in documentGuids)
            {
                foreach (ResultRow row in SelectRows((IntPtr)SelectByGuid(id)))
                {
                    // Reading a document here also fills the GUID-to-id cache, which spares a
                    // later TryGetInternalId its native lookup.
                    CacheDocumentId(id, new AADocItem(row.m_projectId, row.m_documentId));
                    var status = row.m_lockedStatus;
                    versions[id] = new DocumentVersionInfo(row.m_projectId, row.m_originalGuid, Guid.Empty, status);
                }
            }
            return versions;
        }

        public virtual bool RestoreReferences(IProgressControl progressControl, int targetFolderId, IList<Guid> docIds)
        {
            // The data source keeps no reference links between documents, so there are none to restore.
            return false;
        }

        public virtual Guid CreateNewVersion(IImportSource importSource, Guid originalId, string versionString, IRelationCollector relationCollector)
        {
            // An original that cannot be resolved yields Guid.Empty, and so does a failed create
            // (an id of 0 or less).
            if (!TryGetInternalId(originalId, out AADocItem original))
            {
                return Guid.Empty;
            }
            // A null versionString is sent as an empty string, and no local file is passed.
            int id = NativeMethods.aaApi_NewDocumentVersionFromFile(original.m_projectId, original.m_documentId, versionString ?? string.Empty, null);
            return id > 0 ? RegisterNewDocument(original.m_projectId, id, relationCollector) : Guid.Empty;
        }

        public virtual ImportStatus ImportDocument(IImportSource importSource, IImportFileInfo doc, bool updateExisting, string filePath, FailedAttributeState attributeErrors)
        {
            var attributes = doc.GetAttributes() ?? new Dictionary<string, string>();
            int projectId = doc.GetTargetFolderId();
            int environmentId = 0, tableId = 0;
            bool createSheet = false;
            // A project with an environment marks attributeErrors as having one; without an
            // environment, the import fails only when DoesRequireValidEnvironment says so for
            // these attributes.
            if (GetEnvironmentDefinition(projectId, ref environmentId, ref tableId, ref createSheet))
            {
                attributeErrors.HasEnvironment = true;
            }
            else if (DoesRequireValidEnvironment(attributes, new HashSet<string>()))
            {
                return ImportStatus.Failed;
            }

            Guid existing = doc.GetExternalId();
            // An update needs both the flag and a known external id. Without both, the file is
            // imported as a new document even when updateExisting is set.
            if (updateExisting && Guid.Empty != existing)
            {
                // The file is replaced in the existing document, and a nonzero return from the
                // client counts as success.
                return TryGetInternalId(existing, out AADocItem item) && 0 != NativeMethods.aaApi_ChangeDocumentFile(item.m_projectId, item.m_documentId, filePath)
                    ? ImportStatus.Imported
                    : ImportStatus.Failed;
            }

            // Name and version come from the attributes through ExtractName and ExtractVersion,
            // and the file name passes through PreprocessFileName first.
            int id = NativeMethods.aaApi_CreateDocumentFromFile(projectId, PreprocessFileName(doc.GetFileName()), ExtractName(attributes) ?? string.Empty, ExtractVersion(attributes), filePath);
            if (id <= 0)
            {
                return ImportStatus.Failed;
            }
            // The new GUID is written back to doc, so a later import with updateExisting can find
            // the document.
            doc.SetExternalId(RegisterNewDocument(projectId, id, null));
            return ImportStatus.Imported;
        }

        private Guid RegisterNewDocument(int projectId, int documentId, IRelationCollector relationCollector)
        {
            Guid guid = Guid.Empty;
            // Each row's GUID is cached against the given ids. If several rows come back the last
            // GUID is returned, and if none come back the result is Guid.Empty.
            foreach (ResultRow row in SelectRows((IntPtr)NativeMethods.aaApi_SelectDocumentDataBuffer(projectId, documentId)))
            {
                guid = row.m_documentGuid;
                CacheDocumentId(guid, new AADocItem(projectId, documentId));
                // Only a VersionIdCollector receives the new ids, and only when the row carries an
                // original GUID.
                if (relationCollector is VersionIdCollector collector && Guid.Empty != row.m_originalGuid)
                {
                    collector.targetDocuments.Add(new AADocItem(projectId, documentId));
                }
            }
            return guid;
        }

        private bool TryGetInternalId(Guid documentGuid, out AADocItem item)
        {
            // On a cache hit, no call is made to the client.
            if (null != m_documentGuidToId && m_documentGuidToId.TryGetValue(documentGuid, out item))
            {
                return true;
            }
            var ids = new AADocItem[1];
            // Success needs both a nonzero return and a positive document id in the one-element
            // array.
            if (0 != NativeMethods.aaApi_GetDocumentIdsByGUIDs(1, new[] { documentGuid }, ids) && ids[0].m_documentId > 0)
            {
                item = ids[0];
                CacheDocumentId(documentGuid, item);
                return true;
            }
            // On failure, item is set to its default so the out parameter is always assigned.
            item = default(AADocItem);
            return false;
        }

        private static void* SelectByGuid(Guid id)
        {
            return NativeMethods.aaApi_GUIDSelectDocumentDataBuffer(ref id);
        }

        /// <summary>
        /// Builds every ResultRow while the buffer is still alive and frees the buffer in finally;
        /// a null pointer yields an empty list.
        /// </summary>
        private static List<ResultRow> SelectRows(IntPtr selected)
        {
            var rows = new List<ResultRow>();
            void* buffer = (void*)selected;
            if (null == buffer)
            {
                return rows;
            }
            try
            {
                int count = UnsafeNativeMethods.aaApi_DmsDataBufferGetCount(buffer);
                for (int i = 0; i < count; ++i)
                {
                    rows.Add(new ResultRow(buffer, (uint)i));
                }
            }
            finally
            {
                UnsafeNativeMethods.aaApi_DmsDataBufferFree(buffer);
            }
            return rows;
        }

        /// <summary>
        /// Scans the set with OrdinalIgnoreCase instead of calling HashSet.Contains, so matching
        /// ignores case whatever comparer the set was built with. A null set or a null name never
        /// matches.
        /// </summary>
        private static bool Contains(HashSet<string> names, string name)
        {
            if (null == names || null == name)
            {
                return false;
            }
            foreach (string candidate in names)
            {
                if (string.Equals(candidate, name, StringComparison.OrdinalIgnoreCase))
                {
                    return true;
                }
            }
            return false;
        }

        private static string TryGet(Dictionary<string, string> attributeMap, string key)
        {
            // Returns null for a null map, a missing key or an empty value, so callers can chain
            // lookups with ??.
            return null != attributeMap && attributeMap.TryGetValue(key, out string value) && !string.IsNullOrEmpty(value) ? value : null;
        }
    }
}
