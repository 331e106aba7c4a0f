/*
 * Turns an edited or new transmittal into one SaveDraftRequest, sends it through m_wsgClient, and
 * returns the draft as read back through m_wsgClientMinimalTree. Create and Update both validate
 * the input and set m_folderIdToGuid, which maps integer folder ids to GUIDs. They then build a
 * parent-to-children folder tree and fill the request with folders, documents and recipients
 * before a single SaveDraft call. The folder step must run before the document step, because the
 * folder callback adds new folders to m_folderIdToGuid and documents look their folders up there.
 * After saving, ignored documents are stored on the package as a JSON attribute built from the
 * server's folder tree.
 */
using ProjectWise;
using System.Linq;
using System.Collections.Generic;
using Bentley.Deliverables.Gateway.TransmittalTypes;
using Bentley.Deliverables.Gateway.Connection.PackageData;
using BRIRIBEX.Model.Enum;
using Newtonsoft.Json;
using System;
using BTSTypes;
using static BTSTypes.Operations;
using Bentley.Deliverables.Gateway.Properties;
using Bentley.Deliverables.Gateway.Connection;
using BRIRIBEX.Model;

namespace Bentley.Deliverables.Gateway.Helpers
{
    /// <summary>
    /// Holds per-call state in m_folderIdToGuid, so one instance should serve one Create or Update
    /// at a time; each call replaces the map before using it.
    /// </summary>
    internal class PackageUpdater
    {
        /// <summary>
        /// Client used for SaveDraft and for creating and deleting package attributes.
        /// </summary>
        private readonly Repository m_wsgClient;
        /// <summary>
        /// Second client, used only to read the saved draft package back through
        /// DraftTransmittal.GetDraftPackage.
        /// </summary>
        private readonly Repository m_wsgClientMinimalTree;

        /// <summary>
        /// Integer folder Id to folder GUID. The root maps to the old root's Uri GUID on Update and
        /// to Guid.Empty on Create. Folders with a Uri map to that GUID, and new folders are added
        /// with fresh GUIDs while the draft request is built.
        /// </summary>
        private Dictionary<int, Guid> m_folderIdToGuid;
        private readonly ILogContext m_logScope;

        /// <summary>
        /// Stores the two clients and the log scope as given; nothing is checked for null here.
        /// </summary>
        public PackageUpdater(Repository wsgClient, Repository wsgClientMinimalTree, ILogContext logScope)
        {
            m_wsgClientMinimalTree = wsgClientMinimalTree;
            m_wsgClient = wsgClient;
            m_logScope = logScope;
        }

        #region Verification

        /// <summary>
        /// On Create the old transmittal is null and only the new one is checked; on Update both
        /// must pass, and the first failure throws.
        /// </summary>
        private void Verify(PWTransmittal oldTr, PWTransmittal newTr)
        {
            if (oldTr != null)
                Verify(oldTr);
            Verify(newTr);
        }

        /// <summary>
        /// Returns null when the folder list forms exactly one well-formed tree; otherwise it logs
        /// the reason and returns the error resource string. Checks run in order and the first
        /// failure wins. Example: folders 0 (parent -1), 2 (parent 3) and 3 (parent 2) pass the
        /// parent and single-root checks. The walk from -1 reaches only folder 0, so 1 != 3 and the
        /// independent-cycle error is returned.
        /// </summary>
        private string VerifyFolders(PWTrFolder[] folders)
        {
            // Only non-empty Uris have to be unique; new folders have no Uri yet and may all share
            // an empty one.
            if (folders
                .Where(x => !string.IsNullOrEmpty(x.Uri))
                .GroupBy(x => x.Uri)
                .Select(grp => grp.First())
                .Count()
                != folders.Count(x => !string.IsNullOrEmpty(x.Uri)))
            {
                m_logScope.Log("Duplicate package folder uris found");
                return Resources.ErrorVerifyingFolders;
            }

            // Ids must be unique because later dictionaries are keyed on them and would throw on
            // duplicates.
            if (folders.GroupBy(x => x.Id).Select(grp => grp.First()).Count() != folders.Length)
            {
                m_logScope.Log("Duplicate package folder ids found");
                return Resources.ErrorVerifyingFolders;
            }

            // Every non-root folder must point at a parent that is in the same list.
            if (folders.Where(folder => folder.ParentId != -1).Any(folder => folders.FirstOrDefault(x => x.Id == folder.ParentId) == null))
            {
                m_logScope.Log("Package folder parent not found");
                return Resources.ErrorVerifyingFolders;
            }

            // Fires for zero roots as well as for several, since the count must be exactly one.
            if (folders.Count(folder => folder.ParentId == -1) != 1)
            {
                m_logScope.Log("Multiple root package folders found");
                return Resources.ErrorVerifyingFolders;
            }

            // Existing Uris are later passed to new Guid(...), so each must parse as a GUID here.
            if (folders.Where(x => !string.IsNullOrEmpty(x.Uri)).Any(x => !Guid.TryParse(x.Uri, out _)))
            {
                m_logScope.Log("Could not convert package folder uri to GUID");
                return Resources.ErrorVerifyingFolders;
            }

            if (folders.Any(folder => folder.ParentId == folder.Id))
            {
                m_logScope.Log("Folder cannot be parent of itself");
                return Resources.ErrorVerifyingFolders;
            }

            // Walks the tree down from the virtual parent -1; the set collects every folder the
            // walk reaches.
            var referencedFolders = new SortedSet<int>();
            if (!CollectReferencedFolders(folders, referencedFolders, -1))
            {
                m_logScope.Log("Package folder circular dependency was detected");
                return Resources.ErrorVerifyingFolders;
            }

            // Folders never reached from the root only point at each other in a loop, so the
            // reachable count falls short of the total.
            if (referencedFolders.Count != folders.Length)
            {
                m_logScope.Log("Package folder circular dependency was detected (independent from main tree)");
                return Resources.ErrorVerifyingFolders;
            }

            return null;
        }

        /// <summary>
        /// Depth-first walk that adds the children of id and then recurses into each of them. It
        /// returns false as soon as a folder id is met a second time. Each level scans the whole
        /// array, so cost grows with folder count times tree size.
        /// </summary>
        private bool CollectReferencedFolders(PWTrFolder[] folders, SortedSet<int> refs, int id)
        {
            foreach (var folder in folders.Where(folder => folder.ParentId == id))
            {
                if (!refs.Add(folder.Id))
                    return false;

                if (!CollectReferencedFolders(folders, refs, folder.Id))
                    return false;
            }

            return true;
        }

        /// <summary>
        /// Returns null when there are no documents or all checks pass; otherwise it logs the
        /// reason and returns an error resource string. Documents need folders, unique non-empty
        /// Ids, a folder that exists, and a Regular name that is unique within its folder
        /// regardless of case. Example: Regular documents "A.pdf" and "a.PDF" both in folder 5 fall
        /// into the group (5, "a.pdf") and are rejected.
        /// </summary>
        private string VerifyDocuments(PWTrFolder[] folders, PWTrDocument[] docs)
        {
            if (docs == null || !docs.Any())
                return null;

            if (folders == null)
            {
                m_logScope.Log("No folders in the package");
                return Resources.ErrorVerifyingDocuments;
            }

            // New documents carry Guid.Empty and are left out, so any number of them may share it.
            var docGroupsWithSameId = docs.Where(doc => doc.Id != Guid.Empty)
                .GroupBy(doc => doc.Id)
                .Where(grp => grp.Count() > 1)
                .ToList();

            if (docGroupsWithSameId.Any())
            {
                m_logScope.Log("Duplicate document ids found in the package - {0}", String.Join(", ", docGroupsWithSameId.Select(g => g.Key)));
                return Resources.ErrorVerifyingDocumentIds;
            }

            if (docs.Any(doc => folders.FirstOrDefault(x => x.Id == doc.FolderId) == null))
            {
                m_logScope.Log("Some documents have invalid folder assigned - {0}", String.Join(", ", docs.Where(doc => folders.FirstOrDefault(x => x.Id == doc.FolderId) == null).Select(doc => doc.Name)));
                return Resources.ErrorVerifyingDocuments;
            }

            // Only Regular documents take part; references and ignored items may repeat a name in
            // a folder.
            var docGroupsWithSameNameInTheSameFolder = docs.Where(doc => doc.DocumentType == PWTrDocType.Regular)
                .GroupBy(doc => new Tuple<int, string>(doc.FolderId, doc.Name.ToLower()))
                .Where(grp => grp.Count() > 1)
                .ToList();

            if (docGroupsWithSameNameInTheSameFolder.Any())
            {
                // The folder ids were already checked for uniqueness by VerifyFolders, so
                // ToDictionary does not meet duplicate keys here.
                var folderNames = folders.ToDictionary(f => f.Id, f => f.Name);
                var combinedNamesList = docGroupsWithSameNameInTheSameFolder.Select(g => string.Format("{0} [{1}]", g.Key.Item2, folderNames[g.Key.Item1]));
                m_logScope.Log("Duplicate document names found in the package - {0}", String.Join(", ", combinedNamesList));
                return Resources.ErrorVerifyingDocumentNames;
            }

            return null;
        }

        /// <summary>
        /// Throws ArgumentException carrying the resource message from the first failing check.
        /// Folder checks are skipped when there are no folders, but documents are still checked
        /// against that null list.
        /// </summary>
        private void Verify(PWTransmittal tr)
        {
            var folders = tr.GetFolders();
            if (folders != null)
            {
                var folderIdVerification = VerifyFolders(folders);
                if (folderIdVerification != null)
                {
                    throw new ArgumentException(folderIdVerification);
                }
            }

            var documentIdVerification = VerifyDocuments(folders, tr.GetDocuments());

            if (documentIdVerification != null)
            {
                throw new ArgumentException(documentIdVerification);
            }
        }

        #endregion
        #region Update
        /// <summary>
        /// Fills saveDraftRequest in a fixed order. It deletes removed documents, creates new
        /// folders, renames existing folders, updates existing documents, adds new documents and
        /// finally deletes removed folders. New folders come before documents so that
        /// m_folderIdToGuid already holds their GUIDs when documents resolve their FolderId.
        /// Otherwise that lookup would throw KeyNotFoundException.
        /// </summary>
        private void UpdateDocFolders(PWTrFolder[] oldItems,
                                      PWTrFolder[] newItems,
                                      Dictionary<int, List<PWTrFolder>> referencedFolders,
                                      PWTrFolder oldRoot,
                                      IEnumerable<PWTrDocument> oldDocuments,
                                      PWTrDocument[] newDocuments,
                                      SaveDraftRequest saveDraftRequest,
                                      IEnumerable<TransmittalPWAttribute> viewColumns)
        {
            // Materialised once because the old documents are searched repeatedly by the
            // predicates and callbacks below.
            var oldDocs = oldDocuments as PWTrDocument[] ?? oldDocuments?.ToArray();

            DeleteDocuments(oldDocs, newDocuments, saveDraftRequest);

            if (newItems != null)
            {
                // First pass: folders without a Uri are new. The walk is parent-first, so a new
                // parent's GUID is already in m_folderIdToGuid when its children build their
                // ParentFolder.
                CreateUpdateFolders(newItems.First(x => x.ParentId == -1), PackageFolderType.Root, referencedFolders, x => string.IsNullOrEmpty(x.Uri),
                                    (packageItem, folder) =>
                                    {
                                        var draftFolder = new DraftFolder
                                        {
                                            Id = Guid.NewGuid(),
                                            Name = packageItem.Name,
                                            ParentId = packageItem.ParentFolder?.Id,
                                            Type = packageItem.Type
                                        };
                                        saveDraftRequest.Folders.Add(draftFolder);
                                        // Records the generated GUID so child folders and
                                        // documents in this folder can refer to it within the same
                                        // request.
                                        m_folderIdToGuid.Add(folder.Id, draftFolder.Id);
                                    });
                // Second pass: every existing folder gets a rename entry carrying its current
                // name, whether or not the name changed.
                CreateUpdateFolders(newItems.First(x => x.ParentId == -1), PackageFolderType.Root, referencedFolders, x => !string.IsNullOrEmpty(x.Uri),
                                    (packageItem, folder) => saveDraftRequest.FoldersToRename.Add(new DraftFolderToRename
                                    {
                                        Id = new Guid(folder.Uri),
                                        Name = packageItem.Name
                                    }));
            }

            if (newDocuments != null)
            {
                var transmittalViewColumns = viewColumns as TransmittalPWAttribute[] ?? viewColumns.ToArray();

                // Selects documents to update in place: not ignored now, already having an Id, and
                // not ignored in the old transmittal either.
                Func<PWTrDocument, bool> predicateForExistingFiles = (x) =>
                {
                    if (x.DocumentType == PWTrDocType.Ignored)
                    {
                        return false;
                    }

                    if (x.Id == Guid.Empty)
                    {
                        return false;
                    }

                    // SingleOrDefault would throw on two old documents with the same Id;
                    // verification rules that out for non-empty Ids.
                    var existingDoc = oldDocs.SingleOrDefault(d => d.Id == x.Id);

                    // do not update ignored documents
                    if (existingDoc != null && existingDoc.DocumentType == PWTrDocType.Ignored)
                    {
                        return false;
                    }

                    return true;
                };

                CreateUpdateDocuments(newDocuments, // select and update only documents which has been already defined
                                     predicateForExistingFiles,
                                     transmittalViewColumns,
                                     (packageItem, uri) =>
                                     {
                                         // Adds a move entry only for what changed: Type when the
                                         // document switched between reference and non-reference,
                                         // FolderId when its folder GUID differs. Example: old
                                         // document in folder 4, now in folder 7 with a different
                                         // GUID, so FolderId is set and the entry is added.
                                         var existingDoc = oldDocs.SingleOrDefault(d => d.Id == packageItem.Id);
                                         var itemToMove = new ItemToMove { Id = packageItem.Id };
                                         if (existingDoc != null && (existingDoc.DocumentType == PWTrDocType.Reference)
                                              != (packageItem.Type == PackageItemType.Reference))
                                         {
                                             itemToMove.Type = packageItem.Type;
                                         }

                                         // The old folder id is looked up in the map built from
                                         // the new folders; if that id is gone, the document is
                                         // moved.
                                         if (existingDoc != null && (!m_folderIdToGuid.TryGetValue(existingDoc.FolderId, out var oldFolderGuid) || oldFolderGuid != packageItem.Folder.Id))
                                         {
                                             itemToMove.FolderId = packageItem.Folder.Id;
                                         }

                                         if (itemToMove.Type != null || itemToMove.FolderId != null)
                                         {
                                             saveDraftRequest.ItemsToMove.Add(itemToMove);
                                         }

                                         // Old values are passed so that
                                         // UpdateOrCreateItemAttributes sends only attributes
                                         // whose value changed.
                                         var attributes = existingDoc == null
                                             ? new List<OutgoingPackageItemAttribute>()
                                             : CreatePackageItemAttributes(transmittalViewColumns, existingDoc);
                                         UpdateOrCreateItemAttributes(saveDraftRequest, uri, packageItem, attributes);
                                     }, null);

                // Selects documents to add as new items: no Id yet, or previously ignored and now
                // included, which turns them into new items.
                Func<PWTrDocument, bool> predicateForNewFiles = (x) =>
                {
                    if (x.DocumentType == PWTrDocType.Ignored)
                        return false;

                    if (x.Id == Guid.Empty)
                        return true;

                    var existingDoc = oldDocs.SingleOrDefault(d => d.Id == x.Id);

                    // should be new file item (inserted as ignored but change to regular)
                    if (existingDoc != null && existingDoc.DocumentType == PWTrDocType.Ignored)
                        return true;

                    return false;
                };

                // Links are fetched only for the new documents. GetMonikers never returns null, so
                // CreatePackageItem always builds a File in this pass.
                var monikers = GetMonikers(newDocuments.Where(predicateForNewFiles));
                CreateUpdateDocuments(newDocuments, predicateForNewFiles, transmittalViewColumns,
                                    (packageItem, uri) =>
                {
                    // A File without an id means the document was resolved to a link, so a new
                    // file record is added. A File that keeps an id reuses that existing file.
                    var fileGuid = packageItem.File.Id != Guid.Empty ? packageItem.File.Id : Guid.NewGuid();

                    if (packageItem.File.Id == Guid.Empty)
                    {
                        var file = new File
                        {
                            Id = fileGuid,
                            SourceType = FileSourceType.ProjectWiseExternal,
                            Name = packageItem.File.Name,
                            Url = packageItem.File.Url,
                            Revision = packageItem.File.Revision
                        };
                        saveDraftRequest.Files.Add(file);
                    }

                    // An empty folder GUID means the root on Create, which maps to Guid.Empty, so
                    // the item is sent without a folder.
                    var item = new DraftItem
                    {
                        Id = Guid.NewGuid(), // no need to use same guid as a new packageItem replaces document
                        FolderId = Guid.Empty != packageItem.Folder.Id ? packageItem.Folder.Id : (Guid?)null,
                        Type = packageItem.Type,
                        FileId = fileGuid,
                        ExternalId = packageItem.ExternalId
                    };
                    saveDraftRequest.Items.Add(item);

                    // No old attributes are passed, so every attribute of the new item is sent.
                    UpdateOrCreateItemAttributes(saveDraftRequest, item.Id, packageItem);
                }, monikers);
            }

            // Old folders are grouped under their parents and walked from the old root; on Create
            // the old list is empty and this is skipped.
            if (oldItems != null && oldItems.Any())
            {
                var referencedOldFolders = this.BuildTree(oldItems, x => x.ParentId, x => x.ParentId != -1);
                DeleteFolders(newItems, referencedOldFolders, oldRoot.Id, saveDraftRequest);
            }
        }



        /// <summary>
        /// Resolves document ids to link strings keyed by the document's persistent id, which
        /// CreatePackageItem matches against PwItemId. Documents with an empty PwItemId are
        /// skipped. When none remain, an empty dictionary is returned without opening a datasource.
        /// </summary>
        private static Dictionary<Guid, string> GetMonikers(IEnumerable<PWTrDocument> newDocs)
        {
            var pwItemIds = newDocs
                .Where(doc => doc.PwItemId != Guid.Empty)
                .Select(doc => new DocumentId(doc.PwItemId))
                .ToArray();

            if (!pwItemIds.Any())
                return new Dictionary<Guid, string>();

            var datasources = Datasource.CreateFromActive();
            return Moniker
                .CreateFrom(datasources, pwItemIds)
                .ToDictionary(m => m.Document.PersistentId,
                              m => m.ToString(Moniker.ResourceType.URL_TO_WINDOWS));
        }

        /// <summary>
        /// Walks the local tree and the server tree together from their roots and pairs each local
        /// child with the server child of the same name under the matched parent. Example: root 0
        /// maps to server root R, and local child "Drawings" with id 3 maps to the one server child
        /// of R named "Drawings". Single throws if that name is missing or repeated.
        /// </summary>
        private void GetMapFolderIntIdToGuid(Dictionary<int, List<PWTrFolder>> folders, int rootId, Dictionary<Guid, List<OutgoingPackageFolder>> outgoingPackageFolders, OutgoingPackageFolder rootFolder, Dictionary<int, Guid> map)
        {
            map.Add(rootId, rootFolder.Id);

            if (!folders.TryGetValue(rootId, out var outPackageFolder))
                return;

            // This needs to only get the CHILD folder that matches that is on the root folder
            foreach (var folder in outPackageFolder)
            {
                var folderInWsg = outgoingPackageFolders[rootFolder.Id].Single(x => x.Name == folder.Name);
                GetMapFolderIntIdToGuid(folders, folder.Id, outgoingPackageFolders, folderInWsg, map);
            }
        }

        /// <summary>
        /// Deletes any existing "IgnoredItems" string attribute, then recreates it from the current
        /// ignored documents and returns the updated attribute array. When there are no ignored
        /// documents, the old attribute is only removed from the array. The folder map is rebuilt
        /// from the saved package's folders, so the stored GUIDs match the package as read back.
        /// </summary>
        private OutgoingPackageAttribute[] CreateUpdateIgnoredDocuments(OutgoingPackageFolder[] outgoingPackageFolders, Dictionary<int, List<PWTrFolder>> referencedFolders, PWTrFolder[] folders, PWTrDocument[] newDocs, PackageId id, OutgoingPackageAttribute[] attributes, TransmittalPWAttribute[] viewColumns)
        {
            var ignoredItemsAttr = attributes.FirstOrDefault(x => x.Name == "IgnoredItems" && x.DataType == AttributeDataType.String);
            if (ignoredItemsAttr != null)
            {
                m_logScope.Log("Client.OutgoingPackageAttributes.Delete ({0})", ignoredItemsAttr.Id);
                m_wsgClient.OutgoingPackageAttributes.Delete(id.BentleyConnectKey, ignoredItemsAttr.Id);
            }

            var ignoredItems = newDocs == null ? null : newDocs.Where(x => x.DocumentType == PWTrDocType.Ignored).ToArray();
            if (ignoredItems == null || !ignoredItems.Any())
            {
                if (ignoredItemsAttr != null)
                    return attributes.Where(x => x != ignoredItemsAttr).ToArray();
                return attributes;
            }

            // hasParent is checked before getParentId in BuildTree, so the server root's null
            // ParentFolder is never dereferenced.
            var referencedPackageFolders = this.BuildTree(outgoingPackageFolders, x => x.ParentFolder.Id, x => x.ParentFolder != null);

            var map = new Dictionary<int, Guid>(referencedFolders.Count);
            // The local root is the folder with ParentId -1; the server root is the Root-type
            // folder with no parent.
            GetMapFolderIntIdToGuid(referencedFolders, folders.Single(x => x.ParentId == -1).Id, referencedPackageFolders, outgoingPackageFolders.Single(x => x.ParentFolder == null && x.Type == PackageFolderType.Root), map);
            var documentMonikers = GetMonikers(ignoredItems);

            // Each ignored document is serialised as a full package item, with its link,
            // attributes and server folder GUID; null properties are left out of the JSON.
            string ignoredItemsExternalIds = JsonConvert.SerializeObject(ignoredItems.Select(doc =>
                CreatePackageItem(
                    doc,
                    documentMonikers,
                    CreatePackageItemAttributes(viewColumns, doc).ToArray(),
                    folderIntId => map[folderIntId]
                )), new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore });
            var ignoredItemsAttribute = m_wsgClient.OutgoingPackageAttributes.Create(id.BentleyConnectKey, "IgnoredItems", AttributeDataType.String, ignoredItemsExternalIds, id.Id);
            // The deleted attribute object is reused with the new value and new Id, so it keeps
            // its place in the array; otherwise the new attribute is appended.
            if (ignoredItemsAttr != null)
            {
                ignoredItemsAttr.Value = ignoredItemsExternalIds;
                ignoredItemsAttr.Id = ignoredItemsAttribute.Id;
            }
            else
            {
                attributes = new List<OutgoingPackageAttribute>(attributes) { ignoredItemsAttribute }.ToArray();
            }
            return attributes;
        }

        /// <summary>
        /// Adds a DraftAttribute for each item attribute that has no exact match in oldAttrs. A
        /// match needs the same template Id, the same sequence number and an ordinally equal value.
        /// With oldAttrs null every attribute is sent. A negative sequence number, the -1 set for
        /// template-id columns, is sent as null.
        /// </summary>
        private void UpdateOrCreateItemAttributes(SaveDraftRequest saveDraftRequest, Guid packageItemId, OutgoingPackageItem packageItem, List<OutgoingPackageItemAttribute> oldAttrs = null)
        {
            if (saveDraftRequest == null)
                throw new ArgumentNullException(nameof(saveDraftRequest));
            if (packageItem == null)
                throw new ArgumentNullException(nameof(packageItem));
            if (packageItem.Attributes == null)
                return;

            foreach (var attr in packageItem.Attributes)
            {
                if (oldAttrs == null ||
                    !oldAttrs.Any(x => x.PackageItemAttributeTemplate.Id == attr.PackageItemAttributeTemplate.Id && x.PackageItemAttributeTemplate.SequenceNumber == attr.PackageItemAttributeTemplate.SequenceNumber && x.Value.Equals(attr.Value, StringComparison.Ordinal)))
                {
                    saveDraftRequest.Attributes.Add(new DraftAttribute
                    {
                        Value = attr.Value,
                        ItemId = packageItemId,
                        TemplateSequenceNumber = attr.PackageItemAttributeTemplate.SequenceNumber < 0
                            ? (int?)null
                            : attr.PackageItemAttributeTemplate.SequenceNumber,
                        TemplateId = attr.PackageItemAttributeTemplate.Id,
                    });
                }
            }
        }

        /// <summary>
        /// Deletes old recipients whose Id is absent from the new list, as judged by
        /// ObjectGuidComparer. It re-sends an existing recipient only when its acknowledge flag,
        /// respond flag or comment changed. New recipients, those without an Id, are sent with
        /// their person details. The Uri of an existing recipient is not part of the change test.
        /// </summary>
        private void UpdateRecipients(IEnumerable<PWTrRecipient> oldRecipients, IEnumerable<PWTrRecipient> newRecipients, SaveDraftRequest saveDraftRequest)
        {
            var oldRecs = oldRecipients as PWTrRecipient[] ?? oldRecipients.ToArray();
            var newRecs = newRecipients as PWTrRecipient[] ?? newRecipients.ToArray();

            saveDraftRequest.AddRecipientsToDelete(oldRecs.Where(x => Guid.Empty != x.Id).Except(newRecs, new ObjectGuidComparer()).Select(x => x.Id));

            foreach (var recipient in newRecs)
            {
                var draftRecipient = new DraftRecipient
                {
                    Uri = recipient.Uri,
                    Comment = recipient.Comment,
                    IsAcknowledgeRequired = recipient.NeedsToAcknowledge,
                    IsResponseRequired = recipient.NeedsToRespond,
                };
                // For existing recipients then only update what changed.
                if (Guid.Empty != recipient.Id)
                {
                    // Equality on all three compared fields means nothing to send, so the
                    // recipient is skipped.
                    var oldRec = oldRecs.SingleOrDefault(r => r.Id == recipient.Id);
                    if (oldRec != null && oldRec.NeedsToAcknowledge == recipient.NeedsToAcknowledge
                        && oldRec.NeedsToRespond == recipient.NeedsToRespond && oldRec.Comment == recipient.Comment)
                        continue;
                    draftRecipient.Id = recipient.Id;
                }
                else
                {
                    // Recipients without an Id must carry a Person, since its fields are read
                    // without a null check.
                    draftRecipient.PersonEmail = recipient.Person.Email;
                    draftRecipient.PersonRole = recipient.Person.Role;
                    // only the first value in the roles member is used, roles member is an array b/c schema is shared across memebers objects
                    var roles = recipient.Person.Membership.FirstOrDefault();
                    if (roles != null)
                    {
                        draftRecipient.PersonRoleTitle = roles.JobTitle;
                    }
                    // Link ids are sent only when present and not Guid.Empty.
                    if (recipient.Person.ProjectLinkId.HasValue && Guid.Empty != recipient.Person.ProjectLinkId.Value)
                    {
                        draftRecipient.ProjectLinkId = recipient.Person.ProjectLinkId;
                    }
                    if (recipient.Person.LinkInviteId.HasValue && Guid.Empty != recipient.Person.LinkInviteId.Value)
                    {
                        draftRecipient.LinkInviteId = recipient.Person.LinkInviteId;
                    }
                }
                saveDraftRequest.Recipients.Add(draftRecipient);
            }
        }

        /// <summary>
        /// Requires newTr.Id, a non-null oldTr, old folders that all have Uris and old non-ignored
        /// documents that all have Ids. When every header field matches, the request carries only
        /// the package id, so only the changes to folders, documents and recipients are sent.
        /// Example: a changed Comment alone makes the request carry the full header. After
        /// SaveDraft the package is read back and its ignored-documents attribute is rewritten.
        /// </summary>
        public PWTransmittal Update(string repositoryId, PWTransmittal oldTr, PWTransmittal newTr, string currentUser)
        {
            if (newTr.Id == null)
                throw new ArgumentException("pwTransmittal.Id");

            Verify(oldTr, newTr);

            var oldFolders = oldTr.GetFolders();
            if (oldFolders != null)
            {
                if (oldFolders.Any(x => string.IsNullOrEmpty(x.Uri)))
                    throw new ArgumentException("oldTr.Folders");
            }
            var oldDocs = oldTr.GetDocuments();
            if (oldDocs != null)
            {
                if (oldDocs.Any(x => x.Id == Guid.Empty && x.DocumentType != PWTrDocType.Ignored))
                    throw new ArgumentException("oldTr.Documents");
            }

            var package = PackageFrom(newTr);
            // True only when none of the listed header fields changed and the DxMatrix is not
            // flagged as changed.
            var accessesDraftAllowed = (
                oldTr.Subject == newTr.Subject &&
                oldTr.Classification == newTr.Classification &&
                oldTr.Purpose.Id == newTr.Purpose.Id &&
                oldTr.Comment == newTr.Comment &&
                oldTr.IssueDueDate.Date == newTr.IssueDueDate.Date &&
                oldTr.IssueDueDate.ReminderNumDays == newTr.IssueDueDate.ReminderNumDays &&
                oldTr.AcknowledgementDueDate.Date == newTr.AcknowledgementDueDate.Date &&
                oldTr.AcknowledgementDueDate.ReminderNumDays == newTr.AcknowledgementDueDate.ReminderNumDays &&
                oldTr.AcknowledgementDueDate.NumDays == newTr.AcknowledgementDueDate.NumDays &&
                oldTr.ResponseDueDate.ReminderNumDays == newTr.ResponseDueDate.ReminderNumDays &&
                oldTr.ResponseDueDate.Date == newTr.ResponseDueDate.Date &&
                oldTr.ResponseDueDate.NumDays == newTr.ResponseDueDate.NumDays &&
                oldTr.CoverLetterTemplateId == newTr.CoverLetterTemplateId &&
                oldTr.DxmRowId == newTr.DxmRowId &&
                newTr.IsDxMatrixChanged == false &&
                oldTr.IsConfidential == newTr.IsConfidential
            );

            var acc = accessesDraftAllowed
                ? new SaveDraftRequest(newTr.Id.Value)
                : new SaveDraftRequest(
                    newTr.Id.Value,
                    package.Name, // Name
                    null,
                    newTr.Classification, // Classification
                    package.PurposeTemplate.Id, // PurposeTemplateId
                    package.Comment, // Comment
                    package.IssueDueDate ?? DateTime.MinValue, // IssueDueDate
                    package.IssueDueReminderDaysCount, // IssueDueReminders
                    package.AcknowledgeDueActiveType, // AcknowledgeDueActiveType
                    package.AcknowledgeDueDate, // AcknowledgeDueDate
                    package.AcknowledgeDueDaysAfterIssue, // AcknowledgeDueDaysAfterIssue
                    package.AcknowledgeDueReminderDaysCount, // AcknowledgeDueReminders
                    package.ResponseDueActiveType, // ResponseDueActiveType
                    package.ResponseDueDate, // ResponseDueDate
                    package.ResponseDueDaysAfterIssue, // ResponseDueDaysAfterIssue
                    package.ResponseDueReminderDaysCount, // ResponseDueReminders
                    null,
                    package.CoverLetterTemplate?.Id, // CoverLetterTemplateId
                    (oldTr.DxmRowId != newTr.DxmRowId) || (newTr.IsDxMatrixChanged == true)
                        ? package.DxMatrixRow.Id
                        : (Guid?)null,
                    package.IsConfidential
                );

            var draftRequest = acc;
            // Verify already guaranteed exactly one root whenever folders exist, so Single does
            // not throw here.
            var root = oldFolders?.Single(x => x.ParentId == -1);
            var newFolders = newTr.GetFolders();
            var newDocuments = newTr.GetDocuments();
            // The old root's Uri is known to be non-empty from the check above, so new Guid does
            // not meet an empty string.
            m_folderIdToGuid = BuildMap(newFolders, root == null ? Guid.Empty : new Guid(root.Uri));

            var referencedFolders = this.BuildTree(newFolders, x => x.ParentId, x => x.ParentId != -1);
            // Without view data, documents get an empty column list.
            var viewColumns = newTr.ViewData == null ? System.Array.Empty<TransmittalPWAttribute>() : newTr.ViewData.Columns;

            UpdateDocFolders(oldFolders, newFolders, referencedFolders, root, oldDocs, newDocuments, draftRequest, viewColumns);
            UpdateRecipients(oldTr.Recipients, newTr.Recipients, draftRequest);

            m_logScope.Log("Client.Operations.SaveDraft ({0}:{1}, {2})", repositoryId, newTr.Id.Value, package.Name);
            m_wsgClient.Operations.SaveDraft(repositoryId, draftRequest);

            var packageId = PackageId.Create(repositoryId, newTr.Id.Value);

            m_logScope.Log("Client.OutgoingPackages.GetRequest ({0})", packageId);
            var createdPackage = DraftTransmittal.GetDraftPackage(m_logScope, m_wsgClientMinimalTree, packageId);
            // Runs after SaveDraft because the attribute needs the server's folder tree to turn
            // integer folder ids into GUIDs.
            createdPackage.Attributes = CreateUpdateIgnoredDocuments(createdPackage.Folders, referencedFolders, newFolders, newDocuments, packageId, createdPackage.Attributes, viewColumns);

            return new PWOutgoingTransmittal(repositoryId, createdPackage, currentUser);
        }

        /// <summary>
        /// Builds a new draft. Folders must have no Uri and documents no Id, since everything is
        /// created fresh. With a PackageTemplateId, newVersion takes priority over forward, and
        /// CopyOutgoing is used when neither is set. consolidate is applied only in the forward
        /// case. Forwarded documents' PwItemIds are stored as a JSON "ForwardedItems" attribute
        /// before the package is read back.
        /// </summary>
        public PWTransmittal Create(string repositoryId, Guid projectId, PWTransmittal newTr, string currentUser, bool forward, bool consolidate, bool newVersion)
        {
            Verify(null, newTr);
            var newFolders = newTr.GetFolders();
            if (newFolders != null)
            {
                if (newFolders.Any(x => !string.IsNullOrEmpty(x.Uri)))
                    throw new ArgumentException("newTr.Folders");
            }
            var newDocuments = newTr.GetDocuments();
            if (newDocuments != null)
            {
                if (newDocuments.Any(x => x.Id != Guid.Empty))
                    throw new ArgumentException("newTr.Documents");
            }

            var package = PackageFrom(newTr);
            // Guid.Empty as the package id lets SaveDraft create the package; its returned GUID
            // identifies it afterwards.
            var draftRequest = new SaveDraftRequest(
                Guid.Empty,
                package.Name, // Name
                projectId, // ProjectId
                newTr.Classification, // Classification
                package.PurposeTemplate.Id, // PurposeTemplateId
                package.Comment, // Comment
                package.IssueDueDate, // IssueDueDate
                package.IssueDueReminderDaysCount, // IssueDueReminders
                package.AcknowledgeDueActiveType, // AcknowledgeDueActiveType
                package.AcknowledgeDueDate, // AcknowledgeDueDate
                package.AcknowledgeDueDaysAfterIssue, // AcknowledgeDueDaysAfterIssue
                package.AcknowledgeDueReminderDaysCount, // AcknowledgeDueReminders
                package.ResponseDueActiveType, // ResponseDueActiveType
                package.ResponseDueDate, // ResponseDueDate
                package.ResponseDueDaysAfterIssue, // ResponseDueDaysAfterIssue
                package.ResponseDueReminderDaysCount, // ResponseDueReminders
                null,
                package.CoverLetterTemplate?.Id, // CoverLetterTemplateId
                package.DxMatrixRow.Id,
                package.IsConfidential
            );

            if (newTr.PackageTemplateId != null)
            {
                if (newVersion == true)
                {
                    draftRequest.TemplateType = TemplateType.NewVersion;
                }
                else if (forward == true)
                {
                    draftRequest.TemplateType = TemplateType.ForwardIncoming;
                    draftRequest.AutoConsolidateForwardedResponses = consolidate;
                }
                else
                {
                    draftRequest.TemplateType = TemplateType.CopyOutgoing;
                }
                draftRequest.TemplateId = newTr.PackageTemplateId;
            }

            // The root maps to Guid.Empty, so top-level folders get no ParentFolder and root
            // documents get no FolderId.
            m_folderIdToGuid = BuildMap(newFolders, Guid.Empty);

            var referencedFolders = this.BuildTree(newFolders, x => x.ParentId, x => x.ParentId != -1);
            var viewColumns = newTr.ViewData == null ? System.Array.Empty<TransmittalPWAttribute>() : newTr.ViewData.Columns;

            // Empty old lists mean nothing is deleted, renamed or moved; a null old root is never
            // read because the old-folder step is skipped.
            UpdateDocFolders(System.Array.Empty<PWTrFolder>(), newFolders, referencedFolders, null, System.Array.Empty<PWTrDocument>(), newDocuments, draftRequest, viewColumns);
            UpdateRecipients(System.Array.Empty<PWTrRecipient>(), newTr.Recipients, draftRequest);

            m_logScope.Log("Client.Operations.SaveDraft ({0}:NEW, {1})", repositoryId, package.Name);
            var packageGuid = m_wsgClient.Operations.SaveDraft(repositoryId, draftRequest);
            var packageId = PackageId.Create(repositoryId, packageGuid);

            // The HashSet drops repeats, so two forwarded documents with the same PwItemId produce
            // one JSON entry.
            HashSet<Guid> idsToTest = newDocuments == null ? null : new HashSet<Guid>(newDocuments.Where(x => x.IsForwarded).Select(x => x.PwItemId));

            if (idsToTest != null && idsToTest.Any())
            {
                string value = JsonConvert.SerializeObject(idsToTest);
                m_wsgClient.OutgoingPackageAttributes.Create(packageId.BentleyConnectKey, "ForwardedItems", AttributeDataType.String, value, packageId.Id);
            }

            m_logScope.Log("Client.OutgoingPackages.GetRequest ({0})", packageId);
            var createdPackage = DraftTransmittal.GetDraftPackage(m_logScope, m_wsgClientMinimalTree, packageId);
            createdPackage.Attributes = CreateUpdateIgnoredDocuments(createdPackage.Folders, referencedFolders, newFolders, newDocuments, packageId, createdPackage.Attributes, viewColumns);

            return new PWOutgoingTransmittal(repositoryId, createdPackage, currentUser);
        }

        /// <summary>
        /// Copies the header fields into an OutgoingPackage. A reminder count of -1 becomes null.
        /// For acknowledgement and response due dates, a null date selects the days-after-issue
        /// mode with NumDays, and otherwise the concrete date is used. CoverLetterTemplate is
        /// always set, with the default value when no id is given, so the ?. at the call sites
        /// always reads an Id.
        /// </summary>
        private OutgoingPackage PackageFrom(PWTransmittal pwTransmittal)
        {
            var package = new OutgoingPackage
            {
                Name = pwTransmittal.Subject,
                Comment = pwTransmittal.Comment,
                PurposeTemplate = new ProjectPurpose { Id = pwTransmittal.Purpose.Id },
                IssueDueDate = pwTransmittal.IssueDueDate.Date,
                IssueDueReminderDaysCount = pwTransmittal.IssueDueDate.ReminderNumDays == -1 ? (int?)null : pwTransmittal.IssueDueDate.ReminderNumDays,
                AcknowledgeDueReminderDaysCount = pwTransmittal.AcknowledgementDueDate.ReminderNumDays == -1 ? (int?)null : pwTransmittal.AcknowledgementDueDate.ReminderNumDays,
                ResponseDueReminderDaysCount = pwTransmittal.ResponseDueDate.ReminderNumDays == -1 ? (int?)null : pwTransmittal.ResponseDueDate.ReminderNumDays,
                DxMatrixRow = new DxMatrixRow { Id = pwTransmittal.DxmRowId },
                IsConfidential = pwTransmittal.IsConfidential,
                CoverLetterTemplate = new OutgoingPackageCoverLetterTemplate { Id = pwTransmittal.CoverLetterTemplateId.GetValueOrDefault() },

            };
            if (pwTransmittal.AcknowledgementDueDate.Date == null)
            {
                package.AcknowledgeDueActiveType = ActiveDueDateType.DaysCountAfterIssue;
                package.AcknowledgeDueDaysAfterIssue = pwTransmittal.AcknowledgementDueDate.NumDays;
            }
            else
            {
                package.AcknowledgeDueActiveType = ActiveDueDateType.ConcreteDate;
                package.AcknowledgeDueDate = pwTransmittal.AcknowledgementDueDate.Date;
            }
            if (pwTransmittal.ResponseDueDate.Date == null)
            {
                package.ResponseDueActiveType = ActiveDueDateType.DaysCountAfterIssue;
                package.ResponseDueDaysAfterIssue = pwTransmittal.ResponseDueDate.NumDays;
            }
            else
            {
                package.ResponseDueActiveType = ActiveDueDateType.ConcreteDate;
                package.ResponseDueDate = pwTransmittal.ResponseDueDate.Date;
            }
            return package;
        }

        /// <summary>
        /// Walks the old tree from the given folder. An old folder whose Uri still appears among
        /// the new folders is kept and its children are examined. Any other folder is marked for
        /// deletion by its Uri GUID, and its children are not visited individually. With newItems
        /// null, every direct child of the start folder is marked.
        /// </summary>
        private void DeleteFolders(ICollection<PWTrFolder> newItems, Dictionary<int, List<PWTrFolder>> referencedFolders, int id, SaveDraftRequest saveDraftRequest)
        {
            if (!referencedFolders.TryGetValue(id, out var oldFolders))
                return;

            foreach (var item in oldFolders)
            {
                if (newItems != null && newItems.FirstOrDefault(x => x.Uri == item.Uri) != null)
                    DeleteFolders(newItems, referencedFolders, item.Id, saveDraftRequest);
                else
                    saveDraftRequest.AddFolderToDelete(new Guid(item.Uri));
            }
        }

        /// <summary>
        /// Deletes old non-ignored documents that have no Id match among the new non-ignored
        /// documents. Example: old Regular document X now marked Ignored is left out of the new
        /// side, so X is deleted and is later stored only in the ignored-items attribute.
        /// </summary>
        private void DeleteDocuments(IEnumerable<PWTrDocument> oldItems, IEnumerable<PWTrDocument> newItems, SaveDraftRequest saveDraftRequest)
        {
            if (oldItems == null)
                return;

            IEnumerable<IGuidObject> docsToDelete;
            if (newItems == null)
            {
                docsToDelete = oldItems.Where(x => x.DocumentType != PWTrDocType.Ignored);
            }
            else
            {
                // ignored documents will not be deleted
                docsToDelete = oldItems.Where(x => x.DocumentType != PWTrDocType.Ignored)
                    .Except(newItems.Where(x => x.Id != Guid.Empty && x.DocumentType != PWTrDocType.Ignored), new ObjectGuidComparer());
            }

            foreach (var doc in docsToDelete)
                saveDraftRequest.AddItemToDelete(doc.Id);
        }

        /// <summary>
        /// Seeds m_folderIdToGuid. The root maps to rootId, and existing folders map to their Uri
        /// GUID. New folders are absent until the folder callback adds them. Add throws on a
        /// repeated id, which verification rules out.
        /// </summary>
        private Dictionary<int, Guid> BuildMap(PWTrFolder[] folders, Guid rootId)
        {
            var result = new Dictionary<int, Guid>(folders?.Length ?? 0);

            if (folders == null)
                return result;

            foreach (var folder in folders)
            {
                if (folder.ParentId == -1)
                    result[folder.Id] = rootId;
                else if (!string.IsNullOrEmpty(folder.Uri))
                    result.Add(folder.Id, new Guid(folder.Uri));
            }

            return result;
        }

        /// <summary>
        /// Groups items under their parent key and drops those for which hasParent is false, so
        /// roots appear only as keys. Example: 0 (root), 1 and 2 under 0, and 3 under 1 give {0:
        /// [1, 2], 1: [3]}. A null array gives an empty dictionary.
        /// </summary>
        private Dictionary<TKey, List<T>> BuildTree<T, TKey>(T[] folders, Func<T, TKey> getParentId, Func<T, bool> hasParent)
        {
            var result = new Dictionary<TKey, List<T>>();
            if (folders == null)
                return result;

            foreach (var folder in folders)
            {
                if (!hasParent(folder))
                    continue;

                if (result.TryGetValue(getParentId(folder), out var children))
                    children.Add(folder);
                else
                    result.Add(getParentId(folder), new List<T> { folder });
            }

            return result;
        }

        /// <summary>
        /// Pre-order walk from folder that applies action to each non-root folder accepted by
        /// predicate, before descending into its children. The parent GUID comes from
        /// m_folderIdToGuid, which throws if the parent is unknown. A Guid.Empty parent, the root
        /// on Create, becomes a null ParentFolder.
        /// </summary>
        private void CreateUpdateFolders(
                            PWTrFolder folder,
                            PackageFolderType type,
                            Dictionary<int, List<PWTrFolder>> referencedFolders,
                            Func<PWTrFolder, bool> predicate,
                            Action<OutgoingPackageFolder, PWTrFolder> action)
        {
            if (folder.ParentId != -1 && predicate(folder))
            {
                var packageFolder = new OutgoingPackageFolder
                {
                    Name = folder.Name,
                    Type = type,
                    ParentFolder = Guid.Empty != m_folderIdToGuid[folder.ParentId] ? new OutgoingPackageFolder { Id = m_folderIdToGuid[folder.ParentId] } : null
                };
                action(packageFolder, folder);
            }

            if (!referencedFolders.TryGetValue(folder.Id, out var children))
                return;

            foreach (var child in children)
            {
                // The child with integer Id 1 becomes ReferencesRoot and everything below it
                // becomes References; other folders are UserCreated. Example: root, then 1
                // (ReferencesRoot), then 5 (References), then 9 (References), while 2 under the
                // root is UserCreated.
                var childType = PackageFolderType.UserCreated;
                if (child.Id == 1)
                    childType = PackageFolderType.ReferencesRoot;
                else if (type == PackageFolderType.ReferencesRoot || type == PackageFolderType.References)
                    childType = PackageFolderType.References;
                CreateUpdateFolders(child, childType, referencedFolders, predicate, action);
            }
        }

        /// <summary>
        /// For each document accepted by predicate, builds attributes and a package item whose
        /// folder GUID comes from m_folderIdToGuid, then passes it with the document's Id to
        /// action. New documents pass Guid.Empty as that Id.
        /// </summary>
        private void CreateUpdateDocuments(
                PWTrDocument[] newDocs,
                Func<PWTrDocument, bool> predicate,
                ICollection<TransmittalPWAttribute> viewColumns,
                Action<OutgoingPackageItem, Guid> action,
                Dictionary<Guid, string> documentMonikers = null)
        {
            foreach (var doc in newDocs.Where(predicate))
            {
                var attributes = CreatePackageItemAttributes(viewColumns, doc);

                var packageItem = CreatePackageItem(doc, documentMonikers, attributes.ToArray(), folderIntId => m_folderIdToGuid[folderIntId]);
                action(packageItem, doc.Id);
            }
        }

        /// <summary>
        /// Pairs each display value with the view column at the same position; ToList runs the
        /// Select once in order, so columnIndex follows the values. Columns without a template
        /// yield null and are dropped. Throws when every remaining value is empty, which includes
        /// the case of no attributes at all. Example: values [a, "", c] with column 1 dropped still
        /// pass because "a" is non-empty.
        /// </summary>
        private List<OutgoingPackageItemAttribute> CreatePackageItemAttributes(IEnumerable<TransmittalPWAttribute> viewColumns, PWTrDocument doc)
        {
            var columnIndex = 0;
            var attributes = doc.DisplayValues
                .Select(attr => CreateOutgoingPackageItemAttribute(viewColumns, attr, columnIndex++))
                .Where(attribute => attribute != null).ToList();
            if (attributes.All(a => string.IsNullOrEmpty(a.Value)))
            {
                throw new Exception("Package contains at least one document with no single attribute defined");
            }
            return attributes;
        }

        /// <summary>
        /// Builds the outgoing item. With monikers, a document that has a link gets a File with
        /// that URL and no id. Other documents get a File that keeps their existing file id and
        /// URI. Without monikers, in the existing-documents pass, File stays null. Ignored and
        /// Regular documents both become the Document type.
        /// </summary>
        private OutgoingPackageItem CreatePackageItem(
                PWTrDocument doc,
                Dictionary<Guid, string> documentMonikers,
                OutgoingPackageItemAttribute[] attributes,
                Func<int, Guid> getFolderGuid)
        {
            File file = null;
            if (documentMonikers != null)
            {
                if (documentMonikers.TryGetValue(doc.PwItemId, out var link))
                {
                    file = new File
                    {
                        Name = doc.FileName,
                        Url = link,
                        Revision = doc.PwSequenceNo
                    };

                }
                else
                {
                    file = new File
                    {
                        Id = doc.FileId,
                        Name = doc.FileName,
                        Url = doc.FileUri,

                    };
                }
            }

            return new OutgoingPackageItem
            {
                Id = doc.Id,
                Type = doc.DocumentType == PWTrDocType.Reference ? PackageItemType.Reference : PackageItemType.Document,
                Folder = new OutgoingPackageFolder { Id = getFolderGuid(doc.FolderId) },
                File = file,
                ExternalId = PWHelper.GetExternalDocId(doc.PwItemId),
                Attributes = attributes,
                Name = doc.Name
            };
        }

        /// <summary>
        /// Reads the column at columnIndex, so the column list must be at least as long as the
        /// document's display values. Columns with neither a template id nor a sequence number, and
        /// upload-time columns, produce no attribute. A sequence number is preferred. Otherwise the
        /// template id is used with sequence number -1, which later goes out as null.
        /// </summary>
        private OutgoingPackageItemAttribute CreateOutgoingPackageItemAttribute(IEnumerable<TransmittalPWAttribute> viewColumns, PWTrDocumentAttribute attr, int columnIndex)
        {
            var column = viewColumns.ElementAt(columnIndex);
            if (!column.HasTemplateId() && !column.HasSequenceNumber())
                return null;
            if (column.FileSystemAssociation == AttributeFileAssociation.UploadTime)
                return null;

            var packageItemAttributeTemplate = new OutgoingPackageItemAttributeTemplate();
            if (column.HasSequenceNumber())
                packageItemAttributeTemplate.SequenceNumber = column.GetSequenceNumber();
            else
            {
                packageItemAttributeTemplate.Id = column.GetTemplateId();
                packageItemAttributeTemplate.SequenceNumber = -1;
            }


            return new OutgoingPackageItemAttribute
            {
                Value = attr.Value.ToString(),
                PackageItemAttributeTemplate = packageItemAttributeTemplate
            };
        }
        #endregion
    }
}
