/*
 * Reconciles a transmittal's draft folders and documents with the current state of a ProjectWise
 * datasource. The caller constructs the processor with the version flag, the related transmittal
 * content and the last issue date, then calls Merge, which rewrites the two arrays passed by
 * reference. When the transmittal is a new version, documents from related transmittals are added
 * to the set that is checked. Each document is looked up by GUID, and documents whose GUID is no
 * longer found are resolved through their original GUID and stored sequence number. Each
 * document's missing, reference-master, has-changes and changed-state fields are then set. Related
 * documents that turn out modified or newly versioned are appended together with the folders they
 * need.
 */
using Property = ProjectWise.Document.Buffer.Property;
using ProjectWise.SqlQuery;
using static ProjectWise.Query;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
    public class PWRelatedDocumentsProcessor
    {
        /// <summary>
        /// Item1 holds the related folders and Item2 holds the related documents. Either the whole
        /// tuple is null or neither item may be null, because MergeDraftWithProjectWise enumerates
        /// both items whenever the tuple is given.
        /// </summary>
        private readonly Tuple<IEnumerable<PWTrFolder>, IEnumerable<PWTrDocument>> m_relatedDocuments;
        private readonly bool m_isNewVersion;
        private readonly DateTime? m_lastIssuedDate;

        public PWRelatedDocumentsProcessor(bool isNewVersion, Tuple<IEnumerable<PWTrFolder>, IEnumerable<PWTrDocument>> relatedDocuments = null, DateTime? lastIssuedDate = null)
        {
            m_isNewVersion = isNewVersion;
            m_relatedDocuments = relatedDocuments;
            m_lastIssuedDate = lastIssuedDate;
        }

        public void Merge(ref PWTrFolder[] initialFolders, ref PWTrDocument[] initialDocuments)
        {
            MergeDraftWithProjectWise(ref initialFolders, ref initialDocuments, m_isNewVersion, m_relatedDocuments, m_lastIssuedDate);
        }

        // In new transmittal version we need to exclude contract documents that are already a part of the document list in the transmittal.
        private PWTrDocument[] AppendRelatedDocuments(PWTrDocument[] documents, IEnumerable<PWTrDocument> relatedDocuments)
        {
            if (relatedDocuments == null)
            {
                return documents;
            }

            var trDocuments = documents.ToList();
            // Empty GUIDs are left out of the set, so a related document that has an empty GUID is
            // still appended.
            var distinctDocumentGuids = new HashSet<Guid>(documents.Where(d => Guid.Empty != d.PwItemId).Select(d => d.PwItemId));

            foreach (var doc in relatedDocuments)
            {
                if (!distinctDocumentGuids.Contains(doc.PwItemId))
                {
                    trDocuments.Add(doc);
                    // Adding each appended GUID to the set also removes duplicates within
                    // relatedDocuments itself.
                    distinctDocumentGuids.Add(doc.PwItemId);
                }
            }

            return trDocuments.ToArray();
        }

        /// <summary>
        /// Derived classes can override this and the other protected virtual methods to supply a
        /// different datasource, query results or value parsing.
        /// </summary>
        protected virtual ProjectWise.Datasource GetActiveProjectWiseDatasource()
        {
            return ProjectWise.Datasource.CreateFromActive();
        }

        /// <summary>
        /// Returns the folder id under which a related document should be listed. The folder is
        /// added to trFolders with its parent chain first if needed, and a folder already listed
        /// with the same parent and name is reused. For example, related folder 7 "Drawings" with
        /// parent 3, when folder 12 "Drawings" under 3 is already listed, yields 12 and nothing is
        /// added.
        /// </summary>
        private int EnsureRelatedDocumentFolder(int folderId, IList<PWTrFolder> trFolders, Dictionary<int, PWTrFolder> relatedFolders)
        {
            //check if folder is already listed
            var folder = trFolders.FirstOrDefault(f => f.Id == folderId);
            if (folder != null)
            {
                return folderId;
            }

            // Throws KeyNotFoundException if the id is neither listed nor among the related
            // folders.
            var newFolder = relatedFolders[folderId];

            if (newFolder.ParentId > 0)
            {
                // The parent is resolved first and ParentId is rewritten to the id actually in
                // use, so the name match below compares against the reused parent. This mutates
                // the related folder object.
                newFolder.ParentId = EnsureRelatedDocumentFolder(newFolder.ParentId, trFolders, relatedFolders);
            }

            var existsingFolder = trFolders.FirstOrDefault(f => f.ParentId == newFolder.ParentId && f.Name == newFolder.Name);

            if (existsingFolder != null)
            {
                return existsingFolder.Id;
            }

            trFolders.Add(newFolder);
            return folderId;
        }

        private IDictionary<Guid, FoundPWDocumentWithDate> FindDocumentFlags(ProjectWise.Datasource ds, IEnumerable<Guid> enumerable)
        {
            IDictionary<Guid, Tuple<Guid, int>> docReplacemnts;
            return FindDocumentFlags(ds, enumerable, null, out docReplacemnts);
        }

        /// <summary>
        /// Queries the documents with the given GUIDs and maps each GUID to its item flags,
        /// last-modified time and version number. When collectChangesFrom is given, a document
        /// whose original document (OrigGuid) changed after that time takes the original's time and
        /// version number, and documentReplacements records doc GUID → (orig GUID, that version).
        /// </summary>
        private IDictionary<Guid, FoundPWDocumentWithDate> FindDocumentFlags(ProjectWise.Datasource ds, IEnumerable<Guid> enumerable, DateTime? collectChangesFrom, out IDictionary<Guid, Tuple<Guid, int>> documentReplacements)
        {
            documentReplacements = new Dictionary<Guid, Tuple<Guid, int>>();
            var collectReplacements = collectChangesFrom.HasValue;

            var item = new ProjectWise.Query.ItemReference(ProjectWise.Buffer.Type.Document);

            var columns = new List<ProjectWise.Query.ItemPropertyReference>();
            // Each index is captured before its column is added, so it is that column's position
            // within every result row.
            var docGuidIndex = columns.Count;
            columns.Add(new ItemPropertyReference(Property.DocGuid));
            var updateTimeIndex = columns.Count;
            columns.Add(new ItemPropertyReference(Property.UpdateTime));
            var fileUpdateTimeIndex = columns.Count;
            columns.Add(new ItemPropertyReference(Property.FileUpdateTime));
            var versionNumberIndex = columns.Count;
            columns.Add(new ItemPropertyReference(Property.VersionNumber));
            var origGuidIndex = columns.Count;
            columns.Add(new ItemPropertyReference(Property.OrigGuid));
            var itemFlagsIndex = columns.Count;
            columns.Add(new ItemPropertyReference(Property.ItemFlags));
            var parameters = columns.ToArray();

            var ctx = new SearchContext(item, parameters);
            ctx.auxParameters.Add(AuxParameter.Make(AuxParameter.PurposeFindDocGuids, enumerable));

            var result = FindProjectWiseDocuments(ds, ctx).ToArray();

            // ToDictionary throws if the datasource returns the same document GUID twice.
            var dictResult = result.ToDictionary(
                x => ParseProjectWiseGuid(x[docGuidIndex]),
                x => new FoundPWDocumentWithDate(
                        Convert.ToInt32(x[itemFlagsIndex]), // itemflags
                        Max(ParseProjectWiseDateTime(x[updateTimeIndex]), /*updateTimeIndex is  update time of a document metadata*/
                            ParseProjectWiseDateTime(x[fileUpdateTimeIndex])), // fileUpdateTimeIndex is actual file update time; however it can be empty if a document was created without any actual file for some reason
                        Convert.ToInt32(x[versionNumberIndex])));
            if (collectReplacements)
            {
                // Only documents with a non-empty OrigGuid can be replaced.
                var docGuids = result.Select(x => new Tuple<Guid, Guid>(ParseProjectWiseGuid(x[docGuidIndex]), ParseProjectWiseGuid(x[origGuidIndex]))).Where(x => x.Item2 != Guid.Empty).ToArray();
                if (docGuids.Any())
                {
                    // Find all origGuids of the current documents
                    ctx = new SearchContext(item, parameters);
                    ctx.auxParameters.Add(AuxParameter.Make(AuxParameter.PurposeFindDocGuids, docGuids.Select(d => d.Item2)));
                    result = FindProjectWiseDocuments(ds, ctx).ToArray(); //send second query to fetch all relted documents

                    var dictRelatedDocumentInfo = result.ToDictionary(
                        x => ParseProjectWiseGuid(x[docGuidIndex]),
                        x => new Tuple<DateTime, int>(
                            Max(ParseProjectWiseDateTime(x[updateTimeIndex]), ParseProjectWiseDateTime(x[fileUpdateTimeIndex])), // fileUpdateTimeIndex is actual file update time; however it can be empty if a document was created without any actual file for some reason
                            Convert.ToInt32(x[versionNumberIndex])));

                    // Converting to a dictionary keyed by document GUID throws if a document
                    // appears twice, although the first query already enforced that.
                    foreach (var docGuid in docGuids.ToDictionary(x => x.Item1, x => x.Item2))
                    {
                        if (dictRelatedDocumentInfo.ContainsKey(docGuid.Value) == false)
                        {
                            continue;
                        }

                        // Both sides go through ToUniversalTime, so a Local-kind value from
                        // ParseProjectWiseDateTime and a caller-supplied date compare in the same
                        // zone.
                        if (dictRelatedDocumentInfo[docGuid.Value].Item1.ToUniversalTime() > collectChangesFrom.Value.ToUniversalTime())
                        {
                            // The item flags of the draft document are kept. Only the date and
                            // version come from the original document.
                            dictResult[docGuid.Key] = new FoundPWDocumentWithDate(dictResult[docGuid.Key].ItemFlags, dictRelatedDocumentInfo[docGuid.Value].Item1, dictRelatedDocumentInfo[docGuid.Value].Item2);
                            documentReplacements[docGuid.Key] = new Tuple<Guid, int>(docGuid.Value, dictResult[docGuid.Key].SequenceNumber);
                        }
                    }
                }
            }
            return dictResult;
        }

        protected virtual object[][] FindProjectWiseDocuments(ProjectWise.Datasource ds, SearchContext searchContext)
        {
            return ds.Query.FindItems(searchContext, null);
        }

        public static DateTime Max(params DateTime[] dates)
        {
            return dates.Max();
        }

        protected virtual Guid ParseProjectWiseGuid(object v)
        {
            return (Guid)v;
        }

        protected virtual DateTime ParseProjectWiseDateTime(object v)
        {
            // Values are marked as Local so that later ToUniversalTime calls shift them by the
            // machine's offset rather than treating them as UTC.
            return DateTime.SpecifyKind(Convert.ToDateTime(v), DateTimeKind.Local);
        }

        private void MergeDraftWithProjectWise(
            ref PWTrFolder[] initialFolders, ref PWTrDocument[] initialDocuments,
            bool isNewVersion, Tuple<IEnumerable<PWTrFolder>, IEnumerable<PWTrDocument>> relatedDocuments = null,
            DateTime? lastIssuedDate = null)
        {
            // Without related documents, both the related list and the folder map are empty. The
            // folder map throws on duplicate folder ids.
            var related = relatedDocuments == null ? Array.Empty<PWTrDocument>() : relatedDocuments.Item2.ToArray();
            var dictRelatedFolders = (relatedDocuments != null ? relatedDocuments.Item1 : Array.Empty<PWTrFolder>()).ToDictionary(f => f.Id);

            // Only a new version pulls in related documents for checking. Otherwise just the
            // draft's own documents are examined.
            var draftDocuments = (!isNewVersion) ? initialDocuments : AppendRelatedDocuments(initialDocuments, related);

            var pwFolders = initialFolders.ToList();
            // GUIDs that come only from related transmittals, not from the draft. Only documents
            // with these GUIDs can be appended to initialDocuments later.
            var initial = new HashSet<Guid>(related.Select(d => d.PwItemId).Except(initialDocuments.Select(d => d.PwItemId)));

            // With nothing to check, the method returns before any datasource access, and both ref
            // arrays stay unchanged.
            if (!draftDocuments.Any())
            {
                return;
            }

            var ds = GetActiveProjectWiseDatasource();

            IDictionary<Guid, Tuple<Guid, int>> documentReplacements;

            // Replacement tracking by original GUID is switched on only for a new version with a
            // known last issue date.
            var mapGuidToFlags = FindDocumentFlags(
                ds,
                draftDocuments.Select(x => x.PwItemId),
                isNewVersion ? lastIssuedDate : null,
                out documentReplacements);

            var actualizedDocuments = new List<PWTrDocument>();

            // A lazy filter. CollectMissingDocumentVersions materialises it before it adds entries
            // to mapGuidToFlags.
            var missingDocumentVersions = draftDocuments.Where(d => Guid.Empty != d.PwItemId && !mapGuidToFlags.ContainsKey(d.PwItemId));
            CollectMissingDocumentVersions(ds,
                mapGuidToFlags,
                documentReplacements,
                missingDocumentVersions.Select(d => new Tuple<Guid, int>(d.PwItemId, d.PwSequenceNo)));

            // The loop mutates the document objects themselves, so changes to draft documents are
            // seen through initialDocuments even when the array is not reassigned.
            foreach (var d in draftDocuments)
            {
                // A document without a ProjectWise GUID is never looked up and is treated as
                // present and unchanged.
                if (Guid.Empty == d.PwItemId)
                {
                    d.IsMissing = d.IsRefMaster = false;
                    d.ChangedState = ChangedDocumentState.NoChanges;
                    continue;
                }

                FoundPWDocumentWithDate fileData;
                d.IsMissing = !mapGuidToFlags.TryGetValue(d.PwItemId, out fileData);
                // The GUID is captured before a replacement can overwrite PwItemId, so the
                // related-set lookup and removal use the original id.
                var pwGuid = d.PwItemId;
                var isFromRelated = initial.Contains(pwGuid);

                if (!d.IsMissing && fileData != null)
                {
                    // The document is a reference master if any bit of this flag mask is set in
                    // its item flags.
                    d.IsRefMaster = (0x003A0000 & fileData.ItemFlags) != 0;

                    var lastUpdate = fileData.LastModified;
                    // HasChanges is left as it was when there is no last issue date.
                    if (lastIssuedDate.HasValue)
                    {
                        d.HasChanges = lastUpdate.ToUniversalTime() > lastIssuedDate.Value.ToUniversalTime();
                    }
                    // A replacement comes either from a newer original document or from a version
                    // resolved for a missing GUID. In both cases the document is repointed to that
                    // GUID and sequence number.
                    if (documentReplacements.ContainsKey(d.PwItemId))
                    {
                        var realDoc = documentReplacements[d.PwItemId];
                        d.PwItemId = realDoc.Item1;
                        d.PwSequenceNo = realDoc.Item2;
                        d.ChangedState = ChangedDocumentState.NewVersion;
                    }
                    else
                    {
                        // draft only
                        if (isNewVersion)
                        {
                            // In a new version without a previous issue, an unchanged document is
                            // Suppressed. When not a new version, ChangedState is left untouched
                            // here.
                            if (!lastIssuedDate.HasValue)
                            {
                                d.ChangedState = ChangedDocumentState.Suppressed;
                            }
                            else if (d.HasChanges)
                            {
                                d.ChangedState = ChangedDocumentState.Modified;
                                d.PwSequenceNo = fileData.SequenceNumber;
                            }
                            else
                            {
                                d.ChangedState = ChangedDocumentState.NoChanges;
                            }
                        }
                    }
                }
                else
                {
                    d.ChangedState = ChangedDocumentState.DocumentMissing;
                }

                // Only related documents that really changed are carried into the draft, and they
                // are placed in a folder that exists in the draft's folder list.
                if (isFromRelated)
                {
                    if (ChangedDocumentState.NewVersion == d.ChangedState ||
                        ChangedDocumentState.Modified == d.ChangedState)
                    {
                        actualizedDocuments.Add(d);
                        // Removing the GUID keeps any later document with the same GUID from being
                        // appended again.
                        initial.Remove(pwGuid);
                        d.FolderId = EnsureRelatedDocumentFolder(d.FolderId, pwFolders, dictRelatedFolders);
                    }
                }
            }

            // Update tr folders only if a folder ensured to be added
            if (pwFolders.Count != initialFolders.Length)
            {
                initialFolders = pwFolders.ToArray();
            }

            // Add actualized documents from related transmittals to the overriden documents list
            if (actualizedDocuments.Any())
            {
                initialDocuments = initialDocuments.Concat(actualizedDocuments).ToArray();
            }
        }

        /// <summary>
        /// Resolves documents whose GUIDs were not found by looking for a document whose original
        /// GUID equals the missing GUID and whose version sequence equals the stored sequence
        /// number. Both mapGuidToFlags and documentReplacements are filled for the old GUID.
        /// </summary>
        private void CollectMissingDocumentVersions(ProjectWise.Datasource ds, IDictionary<Guid, FoundPWDocumentWithDate> mapGuidToFlags, IDictionary<Guid, Tuple<Guid, int>> documentReplacements, IEnumerable<Tuple<Guid, int>> documentIdsWithSequenceI)
        {
            var documentIds = documentIdsWithSequenceI.ToArray();
            var n = documentIds.Length;

            if (n == 0)
            {
                return;
            }

            // Batches of more than ten GUIDs are split in halves recursively, so each SQL IN list
            // holds at most ten. For example, 25 ids become 12 and 13, then 6, 6, 6 and 7.
            if (n > 10)
            {
                CollectMissingDocumentVersions(ds, mapGuidToFlags, documentReplacements, documentIds.Take(n / 2));
                CollectMissingDocumentVersions(ds, mapGuidToFlags, documentReplacements, documentIds.Skip(n / 2));
                return;
            }

            var resultSet = SelectProjectWiseDocumentRelatedVersion(ds, documentIds.Select(x => x.Item1));

            // The key is a Tuple, so lookups compare GUID and sequence by value. Two rows with the
            // same original GUID and sequence make ToDictionary throw.
            var missingDocToVersion = resultSet.ToDictionary(row => new Tuple<Guid, int>(row.OriginalGuid, row.VersionSequence), row => row.DocumentGuid);
            var filteredDocIds = documentIds.Where(d => missingDocToVersion.ContainsKey(d)).ToArray();
            if (!filteredDocIds.Any())
            {
                return;
            }

            var docGuids = filteredDocIds.Select(v => missingDocToVersion[v]);
            var dictGuidToVerData = FindDocumentFlags(ds, docGuids);

            foreach (var k in filteredDocIds)
            {
                var oldGuid = k.Item1;
                var docGuid = missingDocToVersion[k];

                // A version found by SQL but not returned by the item query is skipped, and the
                // document stays missing.
                if (!dictGuidToVerData.ContainsKey(docGuid))
                {
                    continue;
                }

                documentReplacements[oldGuid] = new Tuple<Guid, int>(docGuid, dictGuidToVerData[docGuid].SequenceNumber);
                mapGuidToFlags[oldGuid] = dictGuidToVerData[docGuid];
            }
        }

        protected virtual IEnumerable<ProjectWiseDocumentVersionInfo> SelectProjectWiseDocumentRelatedVersion(ProjectWise.Datasource ds, IEnumerable<Guid> documentGuids)
        {
            // Each GUID is quoted and joined into the IN list.
            var inPart = string.Join(",", documentGuids.Select(x => $"'{x}'"));
            var resultSet = ds
                .SQL
                .Select($@"select o_docguid, o_origguid, o_version_seq
                                                        from dms_doc
                                                        where o_origguid in ({inPart})", null)
                           .Select(row => new ProjectWiseDocumentVersionInfo
                           {
                               DocumentGuid = Guid.Parse(row.Values[0].Data),
                               OriginalGuid = Guid.Parse(row.Values[1].Data),
                               VersionSequence = Convert.ToInt32(row.Values[2].Data),
                           });
            // The Select is lazy, so the rows are parsed by position only when the caller
            // enumerates them. Positions 0, 1 and 2 follow the select list order.
            return resultSet;
        }
    }
}
