/*
 * Merges a transmittal draft's folders and documents with the current state of the active
 * ProjectWise datasource. Merge passes the constructor's settings to MergeDraftWithProjectWise.
 * That method appends related documents only when isNewVersion is set, then calls
 * FindDocumentFlags to read each document's item flags, last-modified time and version sequence.
 * For documents not found by their own GUID, CollectMissingDocumentVersions looks for a row with
 * the same original GUID and sequence. Each document is then marked with IsMissing, IsRefMaster,
 * HasChanges and ChangedState, and may be given a replacement GUID and sequence. Appended
 * documents that changed, and the folders they need, are written back through the ref arrays.
 * Protected virtual members wrap datasource access and value parsing, so a subclass can supply
 * rows without a live datasource.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public class PWRelatedDocumentsProcessor
    {
        /// <summary>
        /// Bit mask tested against a document's ItemFlags; any overlapping bit sets IsRefMaster.
        /// </summary>
        private const int ref_mask = 0x3A0000;

        private readonly bool m_isNewVersion;
        /// <summary>
        /// Item1 holds related folders and Item2 holds related documents; null means there is
        /// nothing to append and no folders to copy.
        /// </summary>
        private readonly Tuple<IEnumerable<PWTrFolder>, IEnumerable<PWTrDocument>> m_relatedDocuments;
        /// <summary>
        /// Baseline for HasChanges. It is passed on for version collection only when m_isNewVersion
        /// is set.
        /// </summary>
        private readonly DateTime? m_lastIssuedDate;

        public PWRelatedDocumentsProcessor(
            bool isNewVersion,
            Tuple<IEnumerable<PWTrFolder>, IEnumerable<PWTrDocument>> relatedDocuments = null,
            DateTime? lastIssuedDate = null)
        {
            m_isNewVersion = isNewVersion;
            m_relatedDocuments = relatedDocuments;
            m_lastIssuedDate = lastIssuedDate;
        }

        /// <summary>
        /// Documents in both arrays are changed in place. initialFolders is replaced only when
        /// folders were added, and initialDocuments only when appended documents turned out new or
        /// modified.
        /// </summary>
        public void Merge(ref PWTrFolder[] initialFolders, ref PWTrDocument[] initialDocuments)
        {
            MergeDraftWithProjectWise(ref initialFolders, ref initialDocuments, m_isNewVersion, m_relatedDocuments, m_lastIssuedDate);
        }

        /// <summary>
        /// Returns a new array: the input documents first, then each related document whose
        /// PwItemId is not already present. Empty GUIDs in the input are not entered into the set,
        /// so one related document with an empty GUID is still added. Example: documents {A, Empty}
        /// and related {A, B, Empty, Empty} give {A, Empty, B, Empty}.
        /// </summary>
        private PWTrDocument[] AppendRelatedDocuments(PWTrDocument[] documents, IEnumerable<PWTrDocument> relatedDocuments)
        {
            if (relatedDocuments == null) return documents;
            
            var appendedList = documents.ToList();
            var existingIds = new HashSet<Guid>(documents.Where(d => Guid.Empty != d.PwItemId).Select(d => d.PwItemId));

            foreach (var rd in relatedDocuments)
            {
                // The set is updated below, so duplicates within relatedDocuments itself are
                // dropped too.
                if (existingIds.Contains(rd.PwItemId)) continue;    // Ignore duplicates

                // Add related document
                appendedList.Add(rd);
                existingIds.Add(rd.PwItemId);
            }

            return appendedList.ToArray();
        }

        /// <summary>
        /// Virtual so a subclass can supply a datasource other than the active one.
        /// </summary>
        protected virtual Datasource GetActiveProjectWiseDatasource()
        {
            return Datasource.CreateFromActive();
        }

        // Function makes sure that folder with specified 'folderId' is in 'trFolders', and returns folderId
        private int EnsureRelatedDocumentFolder(int folderId, IList<PWTrFolder> trFolders, Dictionary<int, PWTrFolder> relatedFolders)
        {
            // A folder already present keeps its id. Otherwise the related folder's parent chain
            // is ensured first, up to a ParentId of 0 or less. Example: related folder 5 with
            // parent 3, and folder 3 with parent 0, neither present: folder 3 is added and returns
            // 3, folder 5 gets ParentId 3, then it is added and returns 5.
            var folder = trFolders.FirstOrDefault(f => f.Id == folderId);
            if (folder != null) return folderId;

            // Throws KeyNotFoundException if the id is neither present nor among the related
            // folders.
            var newFolder = relatedFolders[folderId];
            // This rewrites ParentId on the related folder object itself, so it points at the id
            // actually used in trFolders.
            if (newFolder.ParentId > 0)
                newFolder.ParentId = EnsureRelatedDocumentFolder(newFolder.ParentId, trFolders, relatedFolders);

            // A folder with the same name under the same (possibly remapped) parent is reused,
            // which avoids duplicate siblings when ids differ.
            var sameFolder = trFolders.FirstOrDefault(f => f.ParentId == newFolder.ParentId && f.Name == newFolder.Name);
            if (sameFolder != null)
                return sameFolder.Id;

            trFolders.Add(newFolder);
            return folderId;
        }

        /// <summary>
        /// Plain lookup with no version collection; the replacement map is discarded.
        /// </summary>
        private IDictionary<Guid, FoundPWDocumentWithDate> FindDocumentFlags(Datasource ds, IEnumerable<Guid> enumerable)
        {
            IDictionary<Guid, Tuple<Guid, int>> ignored;
            return FindDocumentFlags(ds, enumerable, null, out ignored);
        }

        /// <summary>
        /// Returns, per document GUID, its item flags, the later of its metadata and file modify
        /// times, and its version sequence. ToDictionary throws if the search returns a GUID twice.
        /// When collectChangesFrom is set, a second search reads the documents named by each row's
        /// OriginalGuid. If such a document was modified after that date, its date and sequence
        /// replace those in the entry while the item flags are kept. The pair (that GUID, its
        /// sequence) is also recorded in documentReplacements.
        /// </summary>
        private IDictionary<Guid, FoundPWDocumentWithDate> FindDocumentFlags(Datasource ds, IEnumerable<Guid> enumerable, DateTime? collectChangesFrom, out IDictionary<Guid, Tuple<Guid, int>> documentReplacements)
        {
            documentReplacements = new Dictionary<Guid, Tuple<Guid, int>>();

            var collectChanges = collectChangesFrom.HasValue;

            ProjectWise.Query.ItemReference item = new ProjectWise.Query.ItemReference(ProjectWise.Document.Buffer.Type.Document);
            var properties = new List<ProjectWise.Query.ItemPropertyReference>();
            // Each index is read before Add, so it equals the column position of that property in
            // every returned row.
            var docGuidIndex = properties.Count; properties.Add(new ProjectWise.Query.ItemPropertyReference(ProjectWise.Document.Buffer.Property.DocumentGuid));
            var updateTimeIndex = properties.Count; properties.Add(new ProjectWise.Query.ItemPropertyReference(ProjectWise.Document.Buffer.Property.Modified));
            var fileUpdateTimeIndex = properties.Count; properties.Add(new ProjectWise.Query.ItemPropertyReference(ProjectWise.Document.Buffer.Property.FileModified)); 
            var versionNumberIndex = properties.Count; properties.Add(new ProjectWise.Query.ItemPropertyReference(ProjectWise.Document.Buffer.Property.VersionSequence));
            var origGuidIndex = properties.Count; properties.Add(new ProjectWise.Query.ItemPropertyReference(ProjectWise.Document.Buffer.Property.OriginalGuid));
            var itemFlagsIndex = properties.Count; properties.Add(new ProjectWise.Query.ItemPropertyReference(ProjectWise.Document.Buffer.Property.ItemFlags));
            var propertiesArray = properties.ToArray();

            var searchContext = new ProjectWise.Query.SearchContext(item, propertiesArray);
            // The auxiliary parameter limits the search to the given document GUIDs.
            searchContext.auxParameters.Add(ProjectWise.Query.AuxParameter.Make(ProjectWise.Query.AuxParameter.PurposeFindDocGuids, enumerable));

            // Find all Documents
            var mainArray = FindProjectWiseDocuments(ds, searchContext).ToArray();

            // Create dictionary - mapGuidToFlags
            var mapGuidToFlags = mainArray.ToDictionary(
                x => ParseProjectWiseGuid(x[docGuidIndex]),
                x => new FoundPWDocumentWithDate(
                        Convert.ToInt32(x[itemFlagsIndex]), 
                        Max(ParseProjectWiseDateTime(x[updateTimeIndex]), ParseProjectWiseDateTime(x[fileUpdateTimeIndex])),
                        Convert.ToInt32(x[versionNumberIndex])));

            // Collect related versions

            if (collectChanges)
            {
                // Only rows that carry a non-empty OriginalGuid take part in version collection.
                var originalGuids = mainArray
                    .Select(x => new Tuple<Guid, Guid>(ParseProjectWiseGuid(x[docGuidIndex]), ParseProjectWiseGuid(x[origGuidIndex])))
                    .Where(x => x.Item2 != Guid.Empty).ToArray();

                if (originalGuids.Any())
                {
                    // A new context is built so the second search holds only the original GUIDs,
                    // not the first GUID list.
                    searchContext = new ProjectWise.Query.SearchContext(item, propertiesArray);
                    searchContext.auxParameters.Add(ProjectWise.Query.AuxParameter.Make(
                        ProjectWise.Query.AuxParameter.PurposeFindDocGuids, originalGuids.Select(d => d.Item2)));

                    // Find all Documents
                    var versionedArray = FindProjectWiseDocuments(ds, searchContext);

                    // Create dictionary - mapGuidToModified
                    var mapVersionedGuidToDate = versionedArray.ToDictionary(
                        x => ParseProjectWiseGuid(x[docGuidIndex]),
                        x =>
                            new Tuple<DateTime, int>(
                                Max(ParseProjectWiseDateTime(x[updateTimeIndex]), ParseProjectWiseDateTime(x[fileUpdateTimeIndex])),
                                Convert.ToInt32(x[versionNumberIndex])));

                    // Keys come from rows already keyed uniquely in mapGuidToFlags, so no
                    // duplicate key arises here.
                    var mapActualToOriginal = originalGuids.ToDictionary(x => x.Item1, x => x.Item2);

                    foreach (var item1 in mapActualToOriginal)
                    {
                        if (mapVersionedGuidToDate.ContainsKey(item1.Value))
                        {
                            var modified = mapVersionedGuidToDate[item1.Value].Item1;   // last modified
                            // Both sides are compared in UTC, so the Local kind set by
                            // ParseProjectWiseDateTime and the caller's kind are reconciled before
                            // the comparison.
                            if (modified.ToUniversalTime() > collectChangesFrom.Value.ToUniversalTime())
                            {
                                mapGuidToFlags[item1.Key] = new FoundPWDocumentWithDate(
                                    mapGuidToFlags[item1.Key].ItemFlags,
                                    mapVersionedGuidToDate[item1.Value].Item1,
                                    mapVersionedGuidToDate[item1.Value].Item2);

                                // The sequence is read from the entry just replaced, so it is the
                                // version sequence of the OriginalGuid document.
                                documentReplacements[item1.Key] = new Tuple<Guid, int>(
                                    item1.Value,
                                    mapGuidToFlags[item1.Key].SequenceNumber);
                            }
                        }
                    }
                }
            }

            return mapGuidToFlags;
        }

        /// <summary>
        /// Each row is an object array in the column order of searchContext's properties.
        /// </summary>
        protected virtual object[][] FindProjectWiseDocuments(Datasource ds, Query.SearchContext searchContext)
        {
            return ds.Query.FindItems(searchContext);
        }

        /// <summary>
        /// Throws InvalidOperationException if called with no dates.
        /// </summary>
        public static DateTime Max(params DateTime[] dates)
        {
            return dates.Max();
        }

        /// <summary>
        /// One row of SelectProjectWiseDocumentRelatedVersion: a document GUID, the original GUID
        /// it points to, and its version sequence.
        /// </summary>
        protected class ProjectWiseDocumentVersionInfo
        {
            public Guid DocumentGuid;
            public Guid OriginalGuid;
            public int VersionSequence;
        }

        /// <summary>
        /// Plain unboxing cast; throws InvalidCastException unless the value is a boxed Guid.
        /// </summary>
        protected virtual Guid ParseProjectWiseGuid(object v)
        {
            return (Guid)v;
        }

        protected virtual DateTime ParseProjectWiseDateTime(object v)
        {
            // Relabels the value as local time without shifting it, so later ToUniversalTime calls
            // subtract the local offset.
            return DateTime.SpecifyKind(Convert.ToDateTime(v), DateTimeKind.Local);
        }

        private void MergeDraftWithProjectWise(
            ref PWTrFolder[] initialFolders, 
            ref PWTrDocument[] initialDocuments, 
            bool isNewVersion, 
            Tuple<IEnumerable<PWTrFolder>, IEnumerable<PWTrDocument>> relatedDocuments = null, 
            DateTime? lastIssuedDate = null)
        {
            // Throws ArgumentNullException if relatedDocuments is set but Item2 is null.
            var appendedDocuments = relatedDocuments == null ? new PWTrDocument[] { } : relatedDocuments.Item2.ToArray();
            // Keyed by folder id for EnsureRelatedDocumentFolder; two related folders with the
            // same id throw ArgumentException.
            var mapAppendedFolderIds = (relatedDocuments == null ? new PWTrFolder[] { } : relatedDocuments.Item1).ToDictionary(f => f.Id);
            // Without a new version, only the initial documents are checked, and the
            // appended-candidate set below matches none of them.
            var documentsToProcess = isNewVersion ? AppendRelatedDocuments(initialDocuments, appendedDocuments) : initialDocuments;

            var enrichedFolders = initialFolders.ToList();
            // GUIDs of related documents that are not already in the draft; only these can be
            // added to initialDocuments at the end.
            var docsSetToProcess = new HashSet<Guid>(appendedDocuments.Select(d => d.PwItemId).Except(initialDocuments.Select(d => d.PwItemId)));

            // With nothing to check, both arrays are returned untouched and no datasource is
            // opened.
            if (!documentsToProcess.Any())
                return;
            
            // Populate isMissing and isRefMaster for documents
            var ds = GetActiveProjectWiseDatasource();
            IDictionary<Guid, Tuple<Guid, int>> mapDocumentIdToReplacements;
            // Later versions are looked up by original GUID only for a new version with a
            // last-issued date.
            var mapGuidToFlags = FindDocumentFlags(ds, documentsToProcess.Select(x => x.PwItemId), isNewVersion ? lastIssuedDate : null, out mapDocumentIdToReplacements);

            var docsToCollectVersionsFor = new List<PWTrDocument>();

            // Find (directly) missing documents
            var missingIds = documentsToProcess.Where(d => Guid.Empty != d.PwItemId && !mapGuidToFlags.ContainsKey(d.PwItemId));
            // For documents not found by GUID, a document whose original GUID and sequence match
            // the stored ones is looked up. Any match is put into both maps, so the loop below
            // treats the document as present and redirects it.
            CollectMissingDocumentVersions(ds, mapGuidToFlags, mapDocumentIdToReplacements, missingIds.Select(d => new Tuple<Guid, int>(d.PwItemId, d.PwSequenceNo)));

            foreach (var doc in documentsToProcess)
            {
                // An empty GUID is never looked up and gets no ChangedState here.
                if (Guid.Empty == doc.PwItemId)
                {
                    // Special case of documents from the same package
                    doc.IsMissing = doc.IsRefMaster = false;
                    continue;
                }

                FoundPWDocumentWithDate flags;

                // IsMissing is set before any later state and stays true only when neither lookup
                // found the GUID.
                doc.IsMissing = !mapGuidToFlags.TryGetValue(doc.PwItemId, out flags);

                var pwItemId = doc.PwItemId;
                // Captured before PwItemId may be replaced below, so the set lookup and removal
                // use the draft's GUID.
                var isAppended = docsSetToProcess.Contains(pwItemId);

                if (!doc.IsMissing && flags != null)
                {
                    // Any shared bit between the mask and the item flags counts as a reference
                    // master.
                    doc.IsRefMaster = 0 != (ref_mask & flags.ItemFlags);
                    var lastModified = flags.LastModified;
                    // Without a last-issued date, HasChanges keeps whatever value the document
                    // already had.
                    if (lastIssuedDate.HasValue)
                    {
                        doc.HasChanges = lastModified.ToUniversalTime() > lastIssuedDate.Value.ToUniversalTime();
                    }

                    // A replacement wins over the date-based states and redirects the document to
                    // the other GUID and sequence.
                    if (mapDocumentIdToReplacements.ContainsKey(doc.PwItemId))
                    {
                        var tuple = mapDocumentIdToReplacements[doc.PwItemId];
                        doc.PwItemId = tuple.Item1;
                        doc.PwSequenceNo = tuple.Item2;
                        doc.ChangedState = ChangedDocumentState.NewVersion;
                    }
                    else if (isNewVersion)
                    {
                        // For a new version with no earlier issue date, the document is Suppressed
                        // rather than compared.
                        if (!lastIssuedDate.HasValue)
                        {
                            doc.ChangedState = ChangedDocumentState.Suppressed;
                        }
                        else if (doc.HasChanges)
                        {
                            doc.ChangedState = ChangedDocumentState.Modified;
                            // A modified document takes the current version sequence from the
                            // datasource.
                            doc.PwSequenceNo = flags.SequenceNumber;
                        }
                        else
                        {
                            doc.ChangedState = ChangedDocumentState.NoChanges;
                        }
                    }                                      
                }
                else
                {
                    // Reached when the GUID was found by neither lookup.
                    doc.ChangedState = ChangedDocumentState.DocumentMissing;
                }

                // Only appended documents that became NewVersion or Modified are added to the
                // draft. Unchanged or missing ones are dropped.
                if (isAppended)
                {
                    if (ChangedDocumentState.NewVersion == doc.ChangedState || ChangedDocumentState.Modified == doc.ChangedState)
                    {
                        docsToCollectVersionsFor.Add(doc);
                        // Removing the GUID stops a second document with the same draft GUID from
                        // being added again.
                        docsSetToProcess.Remove(pwItemId);
                        // The document's folder, and any missing parents, are copied into the
                        // draft's folder list; FolderId may change to an existing same-named
                        // folder.
                        doc.FolderId = EnsureRelatedDocumentFolder(doc.FolderId, enrichedFolders, mapAppendedFolderIds);
                    }
                }
            }

            // Folders are only ever added, so a changed count means new folders exist.
            if (enrichedFolders.Count != initialFolders.Length)
                initialFolders = enrichedFolders.ToArray();
            if (docsToCollectVersionsFor.Any())
                initialDocuments = initialDocuments.Concat(docsToCollectVersionsFor).ToArray();
        }

        /// <summary>
        /// More than 10 entries are split in half recursively, so each SQL query lists at most 10
        /// GUIDs. Example: 25 splits into 12 and 13, then 6 and 6, and 6 and 7.
        /// </summary>
        private void CollectMissingDocumentVersions(
            Datasource ds, 
            IDictionary<Guid, FoundPWDocumentWithDate> mapGuidToFlags, 
            IDictionary<Guid, Tuple<Guid, int>> documentReplacements, 
            IEnumerable<Tuple<Guid, int>> documentIdsWithSequenceI)
        {
            var documentVersions = documentIdsWithSequenceI.ToArray();
            var length = documentVersions.Length;
            if (length == 0) return;

            if (length > 10)
            {
                CollectMissingDocumentVersions(ds, mapGuidToFlags, documentReplacements, documentVersions.Take(length/2));
                CollectMissingDocumentVersions(ds, mapGuidToFlags, documentReplacements, documentVersions.Skip(length/2));
                return;
            }

            // Selects every document row whose original GUID is one of the missing document GUIDs.
            var documentRows = SelectProjectWiseDocumentRelatedVersion(ds, documentVersions.Select(x => x.Item1));
            // Keyed by (original GUID, version sequence), so a match needs the missing document's
            // own stored sequence. Duplicate pairs throw ArgumentException.
            var missingDocToVersion = documentRows.ToDictionary(
                row => new Tuple<Guid,int>(row.OriginalGuid, row.VersionSequence),
                row => row.DocumentGuid);

            // Tuple equality compares values, so the draft pairs match the keys built from the
            // rows.
            var missingDocRows = documentVersions.Where(d => missingDocToVersion.ContainsKey(d)).ToArray();
            if (!missingDocRows.Any()) return;

            var guids = missingDocRows.Select(v => missingDocToVersion[v]);
            // Reads flags for the matched documents so they can stand in for the missing ones.
            var flags = FindDocumentFlags(ds, guids);
            for (var i = 0; i < missingDocRows.Length; ++i)
            {
                var orig = missingDocRows[i].Item1;
                var actual = missingDocToVersion[missingDocRows[i]];
                // A matched GUID that the flag search did not return is left missing.
                if (!flags.ContainsKey(actual)) continue;

                // Keyed by the missing GUID, so the merge loop redirects that document to the
                // found version.
                documentReplacements[orig] = new Tuple<Guid, int>(actual, flags[actual].SequenceNumber);
                mapGuidToFlags[orig] = flags[actual];
            }
        }

        /// <summary>
        /// Builds a comma-separated, single-quoted list of the GUIDs for the IN clause. Columns are
        /// read by position, and Guid.Parse throws on a value it cannot parse.
        /// </summary>
        protected virtual IEnumerable<ProjectWiseDocumentVersionInfo> SelectProjectWiseDocumentRelatedVersion(Datasource ds, IEnumerable<Guid> documentGuids)
        {
            var guids = string.Join(",", documentGuids.Select(x => string.Format("'{0}'", x)));
            var result = ds.SQL.Select(string.Format(@"select o_docguid, o_origguid, o_version_seq
                                                        from dms_doc
                                                        where o_origguid in ({0})", guids));

            return result.Select(row => new ProjectWiseDocumentVersionInfo
            {
                DocumentGuid = Guid.Parse((string)row.Values[0].Data),
                OriginalGuid = Guid.Parse((string)row.Values[1].Data),
                VersionSequence = Convert.ToInt32(row.Values[2].Data)
            });
        }
    }
}
