/*
 * Turns an edited transmittal into one save-draft request for the server, sends it, reads the
 * saved draft back and rebuilds a transmittal from it. Update compares the old and new transmittal
 * and emits only the folder, document, recipient and header changes. Create sends everything from
 * scratch and adds the template options. Both check the input first, then rebuild
 * m_folderIdToGuid, then run the folder and document passes, which read and extend that map. After
 * SaveDraft, the re-read draft is used to store ignored documents as a JSON "IgnoredItems"
 * attribute, and forwarded items as well when creating.
 */
using BTSTypes;
using BRIRIBEX.Model.Enum;
using Newtonsoft.Json;
using ProjectWise.Deliverables.Management.Client.Managed.Connection.PackageData;
using ProjectWise.Deliverables.Management.Client.Managed.Properties;
using ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ProjectWise.Deliverables.Management.Client.Managed.Helpers
{
    /// <summary>
    /// Every call to Update or Create builds its own m_folderIdToGuid and then uses it, so the map
    /// holds state for only one operation at a time.
    /// </summary>
    internal class PackageUpdater
    {
        /// <summary>
        /// Used for SaveDraft and for creating and deleting package attributes.
        /// </summary>
        private readonly Repository m_wsgClient;
        /// <summary>
        /// Used only to read the draft package back after it is saved.
        /// </summary>
        private readonly Repository m_wsgClientMinimalTree;
        /// <summary>
        /// Maps the client's integer folder ids to server folder GUIDs. The root maps to the old
        /// root's GUID, or to Guid.Empty for a new package. Folders that already exist map to the
        /// GUID parsed from their Uri. New folders are added while the first folder pass runs.
        /// </summary>
        private Dictionary<int, Guid> m_folderIdToGuid;
        private readonly ILogContext m_logScope;

        public PackageUpdater(Repository wsgClient, Repository wsgClientMinimalTree, ILogContext logScope)
        {
            m_wsgClientMinimalTree = wsgClientMinimalTree;
            m_wsgClient = wsgClient;
            m_logScope = logScope;
        }

        private void Verify(PWTransmittal oldTr, PWTransmittal newTr)
        {
            // Old transmittal may be NULL
            if (oldTr != null)
            {
                Verify(oldTr);
            }
            Verify(newTr);
        }

        /// <summary>
        /// Returns null when the folder array is consistent. Otherwise it logs the exact reason and
        /// returns the shared folder error text. The checks run in order and stop at the first
        /// failure.
        /// </summary>
        private string VerifyFolders(PWTrFolder[] folders)
        {
            // there should not be folders with same uri
            Guid testGuid;
            // Only folders that carry a Uri are counted, because new folders have none yet. For
            // example, Uris A, A and B give 2 distinct values against 3 folders, which is reported
            // as a duplicate.
            int folderIdempotencyCount = folders.Where(x => !string.IsNullOrEmpty(x.Uri)).GroupBy(x => x.Uri).Select(grp => grp.First()).Count();
            if (folderIdempotencyCount != folders.Count(x => !string.IsNullOrEmpty(x.Uri)))
            {
                m_logScope.Log("Duplicate package folder uris found");
                return Resources.ErrorVerifyingFolders;
            }

            // there should not be folders with same Id
            int count = folders.GroupBy(x => x.Id).Select(grp => grp.First()).Count();
            if (count != folders.Length)
            {
                m_logScope.Log("Duplicate package folder ids found");
                return Resources.ErrorVerifyingFolders;
            }
            // Make sure that every folder has a valid parent reference
            if (folders.Where(folder => folder.ParentId != -1).Any(folder => folders.FirstOrDefault(x => x.Id == folder.ParentId) == null))
            {
                m_logScope.Log("Package folder parent not found");
                return Resources.ErrorVerifyingFolders;
            }
            // Make sure there is one and only one root folder
            if (folders.Count(folder => folder.ParentId == -1) != 1)
            {
                m_logScope.Log("Multiple root package folders found");
                return Resources.ErrorVerifyingFolders;
            }
            //Make sure we can convert uris to valid guids
            if (folders.Where(x => !string.IsNullOrEmpty(x.Uri)).Any(x => !Guid.TryParse(x.Uri, out testGuid)))
            {
                m_logScope.Log("Could not convert package folder uri to GUID");
                return Resources.ErrorVerifyingFolders;
            }
            // Package folder cannot be a parent of itself
            if (folders.Any(folder => folder.ParentId == folder.Id))
            {
                m_logScope.Log("Folder cannot be parent of itself");
                return Resources.ErrorVerifyingFolders;
            }
            // No circular dependency between package folders
            var pool = new SortedSet<int>();
            if (!CollectReferencedFolders(folders, pool, -1))
            {
                m_logScope.Log("Package folder circular dependency was detected");
                return Resources.ErrorVerifyingFolders;
            }

            // Make sure that every folder was used
            if (pool.Count != folders.Length)
            {
                m_logScope.Log("Package folder circular dependency was detected (independent from main tree)");
                return Resources.ErrorVerifyingFolders;
            }
            return null;
        }

        /// <summary>
        /// Depth-first walk over the children of id. It returns false as soon as a folder id is
        /// reached a second time. The recursion goes as deep as the folder tree, and refs gathers
        /// every id it visits.
        /// </summary>
        private bool CollectReferencedFolders(PWTrFolder[] folders, SortedSet<int> refs, int id)
        {
            foreach (var folder in folders.Where(folder => folder.ParentId == id))
            {
                if (!refs.Add(folder.Id))
                {
                    return false;
                }
                if (!CollectReferencedFolders(folders, refs, folder.Id))
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Returns null when there are no documents. If there are documents but no folders, that is
        /// an error, since every document has to sit in a folder.
        /// </summary>
        private string VerifyDocuments(PWTrFolder[] folders, PWTrDocument[] docs)
        {
            if (docs == null)
            {
                return null;
            }
            if (!docs.Any())
            {
                return null;
            }

            if (folders == null)
            {
                m_logScope.Log("No folders in the package");
                return Resources.ErrorVerifyingDocuments;
            }

            // there should not be documents with same doc id
            var docIdDups = docs.Where(doc => doc.Id != Guid.Empty).GroupBy(doc => doc.Id).Where(grp => grp.Count() > 1).ToList();
            if (docIdDups.Any())
            {
                m_logScope.Log("Duplicate document ids found in the package - {0}", string.Join(", ", docIdDups.Select(g => g.Key)));
                return Resources.ErrorVerifyingDocumentIds;
            }

            // Make sure that every document has folder reference
            if (docs.Any(doc => folders.FirstOrDefault(x => x.Id == doc.FolderId) == null))
            {
                m_logScope.Log("Some documents have invalid folder assigned - {0}", string.Join(", ", docs.Where(doc => folders.FirstOrDefault(x => x.Id == doc.FolderId) == null).Select(doc => doc.Name)));
                return Resources.ErrorVerifyingDocuments;
            }

            // there should not be documents with same names in the same folder
            var nameDups = docs.Where(doc => doc.DocumentType == PWTrDocType.Regular).GroupBy(doc => new Tuple<int, string>(doc.FolderId, doc.Name.ToLower())).Where(grp => grp.Count() > 1).ToList();
            if (nameDups.Any())
            {
                // Folder ids are unique once VerifyFolders has passed, so ToDictionary does not
                // throw here.
                var folderNames = folders.ToDictionary(f => f.Id, f => f.Name);
                var names = nameDups.Select(g => $"{g.Key.Item2} [{folderNames[g.Key.Item1]}]");
                m_logScope.Log("Duplicate document names found in the package - {0}", string.Join(", ", names));
                return Resources.ErrorVerifyingDocumentNames;
            }
            return null;
        }

        /// <summary>
        /// Turns the first error message found into an ArgumentException. If there are no folders,
        /// the folder checks are skipped, but any documents then fail in VerifyDocuments.
        /// </summary>
        private void Verify(PWTransmittal tr)
        {
            PWTrFolder[] folders = tr.GetFolders();
            if (folders != null)
            {
                string folderValidation = VerifyFolders(folders);
                if (folderValidation != null)
                {
                    throw new ArgumentException(folderValidation);
                }
            }
            var documentValidation = VerifyDocuments(folders, tr.GetDocuments());
            if (documentValidation != null)
            {
                throw new ArgumentException(documentValidation);
            }
        }

        /// <summary>
        /// Builds every folder and document change into saveDraftRequest. The steps run in this
        /// order: removed documents are deleted, new folders are created, existing folders are
        /// renamed, existing documents are moved or have their attributes updated, new documents
        /// are created, and finally removed folders are deleted. The folder passes must come before
        /// the document passes, because documents look up their folder GUIDs in m_folderIdToGuid.
        /// </summary>
        private void UpdateDocFolders(PWTrFolder[] oldFolders, PWTrFolder[] newFolders, Dictionary<int, List<PWTrFolder>> referencedFolders, PWTrFolder oldRoot, IEnumerable<PWTrDocument> oldDocs, PWTrDocument[] newDocs, Operations.SaveDraftRequest saveDraftRequest, IEnumerable<TransmittalPWAttribute> viewColumns)
        {
            // The documents are materialized once, because the lambda for existing documents
            // searches them again for each new document.
            var oldDocuments = oldDocs as PWTrDocument[] ?? oldDocs?.ToArray();
            DeleteDocuments(oldDocuments, newDocs, saveDraftRequest);
            if (newFolders != null)
            {
                var folder = newFolders.First(x => x.ParentId == -1);
                // First pass, over new folders (those without a Uri) only. Each new folder gets a
                // fresh GUID, which is written to m_folderIdToGuid before the recursion reaches
                // its children, so a child can resolve its new parent.
                CreateUpdateFolders(folder, PackageFolderType.Root, referencedFolders, x => string.IsNullOrEmpty(x.Uri), (packageItem, folder1) =>
                {
                    Operations.DraftFolder draftFolder = new Operations.DraftFolder
                    {
                        Id = Guid.NewGuid(),
                        Name = packageItem.Name,
                        ParentId = packageItem.ParentFolder != null ? packageItem.ParentFolder.Id : (Guid?)null,
                        Type = packageItem.Type
                    };
                    saveDraftRequest.Folders.Add(draftFolder);
                    m_folderIdToGuid.Add(folder1.Id, draftFolder.Id);
                });
                folder = newFolders.First(x => x.ParentId == -1);
                // Second pass, over existing folders. Each one gets a rename entry carrying its
                // current name, whether or not the name changed.
                CreateUpdateFolders(folder, PackageFolderType.Root, referencedFolders, x => !string.IsNullOrEmpty(x.Uri), (packageItem, folder1) => saveDraftRequest.FoldersToRename.Add(new Operations.DraftFolderToRename
                {
                    Id = new Guid(folder1.Uri),
                    Name = packageItem.Name
                }));
            }

            if (newDocs != null)
            {
                // The columns are materialized because they are read by position once for each
                // document attribute.
                var transmittalViewColumns = viewColumns as TransmittalPWAttribute[] ?? viewColumns.ToArray();

                // Existing documents that are not ignored. A move entry is added only when
                // something relevant changed, and attributes are sent only when their values
                // differ from the old document's.
                CreateUpdateDocuments(newDocs, x => x.Id != Guid.Empty && x.DocumentType != PWTrDocType.Ignored, transmittalViewColumns, (packageItem, uri) =>
                {
                    var oldDoc = oldDocuments.SingleOrDefault(d => d.Id == packageItem.Id);
                    var moveItem = new Operations.ItemToMove
                    {
                        Id = packageItem.Id
                    };
                    // Compares whether each side is a reference. A switch between reference and
                    // regular in either direction sets the new type.
                    if (oldDoc != null && (oldDoc.DocumentType == PWTrDocType.Reference) != (packageItem.Type == PackageItemType.Reference))
                    {
                        moveItem.Type = packageItem.Type;
                    }
                    // Uses the current map to find the old folder's GUID. A move is needed when
                    // the old folder id no longer maps, or maps to a GUID other than the new
                    // folder's. For example, old folder 4 maps to G4 while the document now sits
                    // in G7, so it moves to G7.
                    if (oldDoc != null && (!m_folderIdToGuid.TryGetValue(oldDoc.FolderId, out var oldFolderGuid) || oldFolderGuid != packageItem.Folder.Id))
                    {
                        moveItem.FolderId = packageItem.Folder.Id;
                    }

                    if (moveItem.Type.HasValue || moveItem.FolderId.HasValue)
                    {
                        saveDraftRequest.ItemsToMove.Add(moveItem);
                    }

                    // A document with no old match gets an empty old list, so all of its
                    // attributes are sent.
                    var packageItemAttributes = oldDoc == null ? new List<OutgoingPackageItemAttribute>() :
                        CreatePackageItemAttributes(transmittalViewColumns, oldDoc);
                    UpdateOrCreateItemAttributes(saveDraftRequest, uri, packageItem, packageItemAttributes);
                });
                var newDocToCreate = newDocs.Where(x => x.Id == Guid.Empty && x.DocumentType != PWTrDocType.Ignored);
                // Monikers are looked up only for documents being created. Only that pass builds
                // File objects, because the earlier pass passes no moniker dictionary, so its File
                // stays null.
                var documentMonikers = GetMonikers(newDocToCreate);
                CreateUpdateDocuments(newDocs, x => x.Id == Guid.Empty && x.DocumentType != PWTrDocType.Ignored, transmittalViewColumns, (packageItem, uri) =>
                {
                    // A file built from a moniker has no Id. It gets a fresh GUID and a new file
                    // entry in the request. Otherwise the item points at the document's existing
                    // FileId.
                    var fileId = packageItem.File.Id != Guid.Empty ? packageItem.File.Id : Guid.NewGuid();
                    if (packageItem.File.Id == Guid.Empty)
                    {
                        var docFile = new BTSTypes.File
                        {
                            Id = fileId,
                            SourceType = FileSourceType.SharePoint,
                            Name = packageItem.File.Name,
                            Url = packageItem.File.Url,
                            Revision = packageItem.File.Revision,
                        };
                        saveDraftRequest.Files.Add(docFile);
                    }

                    var docItem = new Operations.DraftItem
                    {
                        Id = Guid.NewGuid(),
                        FolderId = Guid.Empty != packageItem.Folder.Id ? packageItem.Folder.Id : (Guid?)null,
                        Type = packageItem.Type,
                        FileId = fileId,
                        ExternalId = packageItem.ExternalId
                    };
                    saveDraftRequest.Items.Add(docItem);
                    // No old attributes are given, so every attribute of the new document is
                    // added.
                    UpdateOrCreateItemAttributes(saveDraftRequest, docItem.Id, packageItem);
                }, documentMonikers);
            }
            if (oldFolders != null && oldFolders.Any())
            {
                // The old folders are grouped by parent, and the walk starts at the old root.
                // Create passes an empty array, so this branch, and its use of the null oldRoot,
                // is skipped there.
                var map = BuildTree(oldFolders, x => x.ParentId, x => x.ParentId != -1);
                DeleteFolders(newFolders, map, oldRoot.Id, saveDraftRequest);
            }
        }

        /// <summary>
        /// Returns moniker strings keyed by the document's persistent id, which CreatePackageItem
        /// later matches against PwItemId. When no document has a PwItemId, it returns an empty map
        /// without touching the datasource.
        /// </summary>
        private static Dictionary<Guid, string> GetMonikers(IEnumerable<PWTrDocument> newDocs)
        {
            var docsToGetMonikerFrom = newDocs.Where(doc => doc.PwItemId != Guid.Empty).Select(doc => new DocumentId(doc.PwItemId)).ToArray();
            if (!docsToGetMonikerFrom.Any())
            {
                return new Dictionary<Guid, string>();
            }
            Datasource dataSrc = Datasource.CreateFromActive();
            var monikers = Moniker.CreateFrom(dataSrc, docsToGetMonikerFrom);
            var documentMonikers = monikers.ToDictionary(m => m.Document.PersistentId, m => m.ToString(Moniker.ResourceType.Standard));
            return documentMonikers;
        }

        /// <summary>
        /// Walks the client folder tree and the saved server folder tree side by side. It pairs
        /// each client child with the server child of the same name under the matching parent.
        /// Single throws if no server child, or more than one, has that name.
        /// </summary>
        private void GetMapFolderIntIdToGuid(Dictionary<int, List<PWTrFolder>> folders, int rootId, Dictionary<Guid, List<OutgoingPackageFolder>> outgoingPackageFolders, OutgoingPackageFolder rootFolder, Dictionary<int, Guid> map)
        {
            map.Add(rootId, rootFolder.Id);
            if (!folders.TryGetValue(rootId, out List<PWTrFolder> tempFolders))
            {
                return;
            }
            foreach (var folder in tempFolders)
            {
                var tempFolder = outgoingPackageFolders[rootFolder.Id].Single(x => x.Name == folder.Name);
                GetMapFolderIntIdToGuid(folders, folder.Id, outgoingPackageFolders, tempFolder, map);
            }
        }

        /// <summary>
        /// Keeps the "IgnoredItems" attribute in step with the ignored documents. Any existing
        /// attribute is deleted on the server first. If ignored documents remain, they are written
        /// out as package items in JSON and a new attribute is created. The returned array reflects
        /// the server state after this, with the attribute removed, replaced or appended.
        /// </summary>
        private OutgoingPackageAttribute[] CreateUpdateIgnoredDocuments(OutgoingPackageFolder[] outgoingPackageFolders, Dictionary<int, List<PWTrFolder>> referencedFolders, PWTrFolder[] folders, PWTrDocument[] newDocs, PackageId id, OutgoingPackageAttribute[] attributes, TransmittalPWAttribute[] viewColumns)
        {
            var ignoredItemsAttr = attributes.FirstOrDefault(x => x.Name == "IgnoredItems" && x.DataType == AttributeDataType.String);
            if (ignoredItemsAttr != null)
            {
                m_logScope.Log("Client.OutgoingPackageAttributes.Delete ({0})", ignoredItemsAttr.Id);
                m_wsgClient.OutgoingPackageAttributes.Delete(id.BentleyConnectKey, ignoredItemsAttr.Id);
            }

            var tempDocs = newDocs?.Where(x => x.DocumentType == PWTrDocType.Ignored).ToArray();
            if (tempDocs == null || !tempDocs.Any())
            {
                // No ignored items to add. The old list was deleted, so drop it from the attribute list as well
                if (ignoredItemsAttr != null)
                {
                    return attributes.Where(x => x != ignoredItemsAttr).ToArray();
                }
                return attributes;
            }

            // Groups the saved server folders by parent GUID. The root has a null ParentFolder, so
            // it is left out, and its key selector is never called.
            var map = BuildTree(outgoingPackageFolders, x => x.ParentFolder.Id, x => x.ParentFolder != null);
            var foldersMap = new Dictionary<int, Guid>(referencedFolders.Count);
            // Builds the folder id map from the saved package, matching folders by name, rather
            // than reusing m_folderIdToGuid.
            GetMapFolderIntIdToGuid(referencedFolders, folders.Single(x => x.ParentId == -1).Id, map, outgoingPackageFolders.Single(x => x.ParentFolder == null && x.Type == PackageFolderType.Root), foldersMap);
            foreach (var doc in tempDocs)
            {
                foreach (var attr in doc.DisplayValues)
                {
                    // This changes the display value objects that newDocs holds, because the same
                    // document objects are enumerated.
                    attr.AttributeId = Guid.Empty;
                }
            }
            var documentMonikers = GetMonikers(tempDocs);
            // The Select is lazy and runs only during serialization. A document whose folder id is
            // missing from foldersMap throws KeyNotFoundException at that point.
            var items = tempDocs.Select(doc => CreatePackageItem(doc, documentMonikers, CreatePackageItemAttributes(viewColumns, doc).ToArray(), (int folderIntId) => foldersMap[folderIntId]));
            // Null properties are left out of the JSON. For example, a document with no file drops
            // its File entry.
            var ignoredItems = JsonConvert.SerializeObject(items, new JsonSerializerSettings
            {
                NullValueHandling = NullValueHandling.Ignore
            });
            var ignoredItemsAttr2 = m_wsgClient.OutgoingPackageAttributes.Create(id.BentleyConnectKey, "IgnoredItems", AttributeDataType.String, ignoredItems, id.Id);

            // Add ignored items attribute back to original attribute list, this is done because the list might just be the original one, if there was no ignored items attribute to begin with.
            if (ignoredItemsAttr != null)
            {
                // Set new values to reuse attribute in the oringal list.
                ignoredItemsAttr.Value = ignoredItems;
                ignoredItemsAttr.Id = ignoredItemsAttr2.Id;
            }
            else
            {
                var newAttrs = new List<OutgoingPackageAttribute>(attributes)
                {
                    ignoredItemsAttr2
                };
                attributes = newAttrs.ToArray();
            }
            
            return attributes;
        }

        /// <summary>
        /// Adds one draft attribute for each attribute of the item. An attribute is skipped when an
        /// old attribute has the same template id, sequence number and value. A negative sequence
        /// number, such as the -1 set for template-id columns, is sent as null.
        /// </summary>
        private void UpdateOrCreateItemAttributes(Operations.SaveDraftRequest saveDraftRequest, Guid packageItemId, OutgoingPackageItem packageItem, List<OutgoingPackageItemAttribute> oldAttrs = null)
        {
            if (saveDraftRequest == null)
            {
                throw new ArgumentNullException(nameof(saveDraftRequest));
            }
            if (packageItem == null)
            {
                throw new ArgumentNullException(nameof(packageItem));
            }

            if(packageItem.Attributes == null)
            {
                return;
            }

            foreach (OutgoingPackageItemAttribute attr in packageItem.Attributes)
            {
                // The static Equals is used so that null template ids compare without throwing.
                if (oldAttrs != null && oldAttrs.Any(x => Equals(x.PackageItemAttributeTemplate.Id, attr.PackageItemAttributeTemplate.Id) && x.PackageItemAttributeTemplate.SequenceNumber == attr.PackageItemAttributeTemplate.SequenceNumber && x.Value.Equals(attr.Value)))
                {
                    continue;
                }
                saveDraftRequest.Attributes.Add(new Operations.DraftAttribute
                {
                    Value = attr.Value,
                    ItemId = packageItemId,
                    TemplateSequenceNumber = attr.PackageItemAttributeTemplate.SequenceNumber >= 0 ? attr.PackageItemAttributeTemplate.SequenceNumber : (int?)null,
                    TemplateId = attr.PackageItemAttributeTemplate.Id
                });
            }
        }

        /// <summary>
        /// Deletes old recipients whose Id is missing from the new list, comparing with
        /// ObjectGuidComparer. It skips existing recipients whose acknowledge, respond and comment
        /// values are unchanged. Changed recipients are sent by Id, and new ones, with an empty Id,
        /// are sent with their person details.
        /// </summary>
        private void UpdateRecipients(IEnumerable<PWTrRecipient> oldRecipients, IEnumerable<PWTrRecipient> newRecipients, Operations.SaveDraftRequest saveDraftRequest)
        {
            var old = oldRecipients as PWTrRecipient[] ?? oldRecipients.ToArray();
            var rec = newRecipients as PWTrRecipient[] ?? newRecipients.ToArray();

            // Old recipients with an empty Id were never saved, so there is nothing to delete for
            // them.
            saveDraftRequest.AddRecipientsToDelete(old.Where(x => Guid.Empty != x.Id).Except(rec, new ObjectGuidComparer()).Select(x => x.Id));

            foreach (PWTrRecipient recipient in rec)
            {
                var localRecipient = new Operations.DraftRecipient
                {
                    Comment = recipient.Comment,
                    IsAcknowledgeRequired = recipient.NeedsToAcknowledge,
                    IsResponseRequired = recipient.NeedsToRespond
                };

                if (Guid.Empty != recipient.Id)
                {
                    var oldRecipient = old.SingleOrDefault(r => r.Id == recipient.Id);
                    if (oldRecipient != null && oldRecipient.NeedsToAcknowledge == recipient.NeedsToAcknowledge && oldRecipient.NeedsToRespond == recipient.NeedsToRespond && oldRecipient.Comment == recipient.Comment)
                    {
                        continue;
                    }
                    localRecipient.Id = recipient.Id;
                }
                else
                {
                    localRecipient.PersonEmail = recipient.Person.Email;
                    localRecipient.PersonRole = recipient.Person.Role;
                    // Only the first membership is used, and only for its job title.
                    var orgMember = recipient.Person.Membership.FirstOrDefault();
                    if (orgMember != null)
                    {
                        localRecipient.PersonRoleTitle = orgMember.JobTitle;
                    }
                    if (recipient.Person.ProjectLinkId != null && Guid.Empty != recipient.Person.ProjectLinkId)
                    {
                        localRecipient.ProjectLinkId = recipient.Person.ProjectLinkId;
                    }
                    if (recipient.Person.LinkInviteId != null && Guid.Empty != recipient.Person.LinkInviteId)
                    {
                        localRecipient.LinkInviteId = recipient.Person.LinkInviteId;
                    }

                }
                saveDraftRequest.Recipients.Add(localRecipient);
            }
        }


        /// <summary>
        /// oldTr is used directly here, so unlike Verify it must not be null. The steps run in this
        /// order: checks, then request header, then folders and documents, then recipients, then
        /// one SaveDraft call, then reading the draft back, then the ignored-items attribute.
        /// </summary>
        public PWTransmittal Update(string repositoryId, PWTransmittal oldTr, PWTransmittal newTr, string currentUser)
        {
            if (newTr.Id == null)
            {
                throw new ArgumentException("pwTransmittal.Id");
            }
            Verify(oldTr, newTr);

            // Verify old transmittal folders
            PWTrFolder[] oldFolders = oldTr.GetFolders();
            if (oldFolders != null)
            {
                // Every old folder came from the server, so each one must already carry its GUID
                // Uri. DeleteFolders and BuildMap parse that Uri.
                if (oldFolders.Any(x => string.IsNullOrEmpty(x.Uri)))
                {
                    throw new ArgumentException("oldTr.Folders");
                }
            }


            // Verify old transmittal documents
            PWTrDocument[] oldDocs = oldTr.GetDocuments();
            if (oldDocs != null)
            {
                // Ignored documents are stored only in the JSON attribute, so they alone may have
                // no Id.
                if (oldDocs.Any(x => x.Id == Guid.Empty && x.DocumentType != PWTrDocType.Ignored))
                {
                    throw new ArgumentException("oldTr.Documents");
                }
            }

            // Convert to package
            var package = PackageFrom(newTr);


            Operations.SaveDraftRequest saveDraftRequest;
            // If none of these header fields changed, the request carries only the package id, and
            // the server header is left as it is.
            var updateMetadata = oldTr.Subject != newTr.Subject ||
            oldTr.Classification != newTr.Classification ||
            oldTr.Purpose.Id != newTr.Purpose.Id ||
            oldTr.Comment != newTr.Comment ||
            oldTr.IssueDueDate.Date != newTr.IssueDueDate.Date ||
            oldTr.IssueDueDate.ReminderNumDays != newTr.IssueDueDate.ReminderNumDays ||
            oldTr.AcknowledgementDueDate.Date != newTr.AcknowledgementDueDate.Date ||
            oldTr.AcknowledgementDueDate.ReminderNumDays != newTr.AcknowledgementDueDate.ReminderNumDays ||
            oldTr.AcknowledgementDueDate.NumDays != newTr.AcknowledgementDueDate.NumDays ||
            oldTr.ResponseDueDate.ReminderNumDays != newTr.ResponseDueDate.ReminderNumDays ||
            oldTr.ResponseDueDate.Date != newTr.ResponseDueDate.Date ||
            oldTr.ResponseDueDate.NumDays != newTr.ResponseDueDate.NumDays ||
            oldTr.CoverLetterTemplateId != newTr.CoverLetterTemplateId ||
            oldTr.DxmRowId != newTr.DxmRowId ||
            newTr.IsDxMatrixChanged ||
            oldTr.IsConfidential != newTr.IsConfidential;
            
            if (!updateMetadata)
            {
                saveDraftRequest = new Operations.SaveDraftRequest(newTr.Id.Value);
            }
            else
            {
                // A missing issue date is sent as DateTime.MinValue here, while Create passes the
                // nullable value through. The matrix row is sent only when it changed or was
                // flagged as changed.
                saveDraftRequest = new Operations.SaveDraftRequest(
                    newTr.Id.Value, name: package.Name, title: null, projectId: null, classification: newTr.Classification, purposeTemplateId: package.PurposeTemplate.Id, comment: package.Comment,
                    issueDueDate: package.IssueDueDate ?? DateTime.MinValue, issueDueReminderDaysCount: package.IssueDueReminderDaysCount, acknowledgeDueActiveType: package.AcknowledgeDueActiveType,
                    acknowledgeDueDate: package.AcknowledgeDueDate, acknowledgeDueDaysAfterIssue: package.AcknowledgeDueDaysAfterIssue,
                    acknowledgeDueReminderDaysCount: package.AcknowledgeDueReminderDaysCount, responseDueActiveType: package.ResponseDueActiveType,
                    responseDueDate: package.ResponseDueDate, responseDueDaysAfterIssue: package.ResponseDueDaysAfterIssue, responseDueReminderDaysCount: package.ResponseDueReminderDaysCount,
                    transmittalTemplateId: null, coverLetterTemplateId: package.CoverLetterTemplate?.Id, dxMatrixRowId: (oldTr.DxmRowId != newTr.DxmRowId || newTr.IsDxMatrixChanged) ? package.DxMatrixRow?.Id : null,
                    isConfidential: package.IsConfidential);
            }

            // Single throws unless there is exactly one old root. Its Uri becomes the root GUID in
            // the map, so new top-level folders attach under the existing root.
            var oldRoot = oldFolders?.Single(folder1 => folder1.ParentId == -1);
            var newFolders = newTr.GetFolders();
            var newDocs = newTr.GetDocuments();
            m_folderIdToGuid = BuildMap(newFolders, oldRoot == null ? Guid.Empty : new Guid(oldRoot.Uri));
            var referencedFolders = BuildTree(newFolders, x => x.ParentId, x => x.ParentId != -1);
            var viewColumns = newTr.ViewData == null ? new TransmittalPWAttribute[0] : newTr.ViewData.Columns;
            UpdateDocFolders(oldFolders, newFolders, referencedFolders, oldRoot, oldDocs, newDocs, saveDraftRequest, viewColumns);
            UpdateRecipients(oldTr.Recipients, newTr.Recipients, saveDraftRequest);

            m_logScope.Log("Client.Operations.SaveDraft ({0}:{1}, {2})", repositoryId, newTr.Id.Value, package.Name);
            m_wsgClient.Operations.SaveDraft(repositoryId, saveDraftRequest);

            PackageId packageId = PackageId.Create(repositoryId, newTr.Id.Value);
            
            m_logScope.Log("Client.OutgoingPackages.GetRequest ({0})", packageId);
            // The draft is read back so that the returned transmittal reflects what the server
            // stored, including server folder GUIDs.
            var newOutPackage = DraftTransmittal.GetDraftPackage(m_logScope, m_wsgClientMinimalTree, packageId);

            newOutPackage.Attributes = CreateUpdateIgnoredDocuments(newOutPackage.Folders, referencedFolders, newFolders, newDocs, packageId, newOutPackage.Attributes, viewColumns);
            var newTransmittal = new PWOutgoingTransmittal(repositoryId, newOutPackage, currentUser);

            return newTransmittal;
        }

        /// <summary>
        /// The input must be entirely new: folders without a Uri and documents without an Id.
        /// Template options apply only when PackageTemplateId is set. In that case newVersion wins
        /// over forward, and consolidate is used only when forwarding.
        /// </summary>
        public PWTransmittal Create(string repositoryId, Guid projectId, PWTransmittal newTr, string currentUser, bool forward, bool consolidate, bool newVersion)
        {
            Verify(null, newTr);

            // Verify new transmittal folders
            PWTrFolder[] newFolders = newTr.GetFolders();
            if (newFolders != null)
            {
                if (newFolders.Any(x => !string.IsNullOrEmpty(x.Uri)))
                {
                    throw new ArgumentException("newTr.Folders");
                }
            }

            // Verify new transmittal documents
            PWTrDocument[] newDocs = newTr.GetDocuments();
            if (newDocs != null)
            {
                if (newDocs.Any(x => x.Id != Guid.Empty))
                {
                    throw new ArgumentException("newTr.Documents");
                }
            }

            // Convert to package
            OutgoingPackage package = PackageFrom(newTr);
            var saveDraftRequest = new Operations.SaveDraftRequest(
                id: Guid.Empty, name: package.Name, title: null,
                projectId: projectId, classification: newTr.Classification, purposeTemplateId: package.PurposeTemplate.Id, comment: package.Comment,
                issueDueDate: package.IssueDueDate, issueDueReminderDaysCount: package.IssueDueReminderDaysCount, acknowledgeDueActiveType: package.AcknowledgeDueActiveType,
                acknowledgeDueDate: package.AcknowledgeDueDate, acknowledgeDueDaysAfterIssue: package.AcknowledgeDueDaysAfterIssue,
                acknowledgeDueReminderDaysCount: package.AcknowledgeDueReminderDaysCount, responseDueActiveType: package.ResponseDueActiveType,
                responseDueDate: package.ResponseDueDate, responseDueDaysAfterIssue: package.ResponseDueDaysAfterIssue, responseDueReminderDaysCount: package.ResponseDueReminderDaysCount,
                transmittalTemplateId: null, coverLetterTemplateId: package.CoverLetterTemplate?.Id, dxMatrixRowId: package.DxMatrixRow?.Id,
                isConfidential: package.IsConfidential);

            if (newTr.PackageTemplateId != null)
            {
                if (newVersion)
                {
                    saveDraftRequest.TemplateType = Operations.TemplateType.Version;
                }
                else if (forward)
                {
                    saveDraftRequest.TemplateType = Operations.TemplateType.Forward;
                    saveDraftRequest.AutoConsolidateForwardedResponses = consolidate;
                }
                else
                {
                    saveDraftRequest.TemplateType = Operations.TemplateType.Copy;
                }

                saveDraftRequest.TemplateId = newTr.PackageTemplateId;
            }

            // The root maps to Guid.Empty, so top-level folders and root-level documents are sent
            // with a null parent.
            m_folderIdToGuid = BuildMap(newFolders, Guid.Empty);
            var referencedFolders = BuildTree(newFolders, x => x.ParentId, x => x.ParentId != -1);
            var viewColumns = newTr.ViewData == null ? new TransmittalPWAttribute[0] : newTr.ViewData.Columns;
            // Empty old arrays mean nothing is deleted, and every folder and document is treated
            // as new.
            UpdateDocFolders(new PWTrFolder[0], newFolders, referencedFolders, null, new PWTrDocument[0], newDocs, saveDraftRequest, viewColumns);
            UpdateRecipients(new PWTrRecipient[0], newTr.Recipients, saveDraftRequest);

            m_logScope.Log("Client.Operations.SaveDraft ({0}:NEW, {1})", repositoryId, package.Name);
            // SaveDraft returns the id of the new package. That id is needed for the attribute
            // calls and for reading the draft back.
            Guid newPackageId = m_wsgClient.Operations.SaveDraft(repositoryId, saveDraftRequest);
            PackageId packageId = PackageId.Create(repositoryId, newPackageId);

            // The PwItemIds of forwarded documents are stored as a JSON array. No attribute is
            // created when there are none.
            var forwardedDocIds = newDocs == null ? null : new HashSet<Guid>(newDocs.Where(x => x.IsForwarded).Select(x => x.PwItemId));
            if(forwardedDocIds != null && forwardedDocIds.Any())
            {
                string forwardedItems = JsonConvert.SerializeObject(forwardedDocIds);
                m_wsgClient.OutgoingPackageAttributes.Create(packageId.BentleyConnectKey, "ForwardedItems", AttributeDataType.String, forwardedItems, packageId.Id);
            }

            m_logScope.Log("Client.OutgoingPackages.GetRequest ({0})", packageId);
            var newOutPackage = DraftTransmittal.GetDraftPackage(m_logScope, m_wsgClientMinimalTree, packageId);

            newOutPackage.Attributes = CreateUpdateIgnoredDocuments(newOutPackage.Folders, referencedFolders, newFolders, newDocs, packageId, newOutPackage.Attributes, viewColumns);
            var newTransmittal = new PWOutgoingTransmittal(repositoryId, newOutPackage, currentUser);

            return newTransmittal;
        }

        /// <summary>
        /// Copies the transmittal's header into a package. A ReminderNumDays of -1 becomes null.
        /// Each due date is set as an exact date when one is given, and otherwise as a number of
        /// days after the issue date, with the date type marking which one applies.
        /// </summary>
        private OutgoingPackage PackageFrom(PWTransmittal pwTransmittal)
        {
            var oPackage = new OutgoingPackage
            {
                Name = pwTransmittal.Subject,
                Comment = pwTransmittal.Comment,
                PurposeTemplate = new ProjectPurpose
                {
                    Id = pwTransmittal.Purpose.Id
                },

                IssueDueDate = pwTransmittal.IssueDueDate.Date,
                IssueDueReminderDaysCount = pwTransmittal.IssueDueDate.ReminderNumDays == -1 ? null : (int?)pwTransmittal.IssueDueDate.ReminderNumDays,
                AcknowledgeDueReminderDaysCount = pwTransmittal.AcknowledgementDueDate.ReminderNumDays == -1 ? null : (int?)pwTransmittal.AcknowledgementDueDate.ReminderNumDays,
                ResponseDueReminderDaysCount = pwTransmittal.ResponseDueDate.ReminderNumDays == -1 ? null : (int?)pwTransmittal.ResponseDueDate.ReminderNumDays,
                DxMatrixRow = new DxMatrixRow
                {
                    Id = pwTransmittal.DxmRowId
                },
                IsConfidential = pwTransmittal.IsConfidential,
                CoverLetterTemplate = new OutgoingPackageCoverLetterTemplate
                {
                    Id = pwTransmittal.CoverLetterTemplateId.GetValueOrDefault()
                },
            };

            if (pwTransmittal.AcknowledgementDueDate.Date != null)
            {
                oPackage.AcknowledgeDueActiveType = ActiveDueDateType.ExactDate;
                oPackage.AcknowledgeDueDate = pwTransmittal.AcknowledgementDueDate.Date;
            }
            else
            {
                oPackage.AcknowledgeDueActiveType = ActiveDueDateType.AfterIssueDate;
                oPackage.AcknowledgeDueDaysAfterIssue = pwTransmittal.AcknowledgementDueDate.NumDays;
            }

            if (pwTransmittal.ResponseDueDate.Date != null)
            {
                oPackage.ResponseDueActiveType = ActiveDueDateType.ExactDate;
                oPackage.ResponseDueDate = pwTransmittal.ResponseDueDate.Date;
            }
            else
            {
                oPackage.ResponseDueActiveType = ActiveDueDateType.AfterIssueDate;
                oPackage.ResponseDueDaysAfterIssue = pwTransmittal.ResponseDueDate.NumDays;
            }

            return oPackage;
        }

        /// <summary>
        /// Walks the old folder tree from id. A folder whose Uri still appears in the new folders
        /// is kept, and its children are checked in turn. Any other folder is deleted without
        /// visiting its children. For example, if old child A (Uri a) holds B and A is gone, only a
        /// is queued for deletion.
        /// </summary>
        private void DeleteFolders(ICollection<PWTrFolder> newItems, Dictionary<int, List<PWTrFolder>> referencedFolders, int id, Operations.SaveDraftRequest saveDraftRequest)
        {
            if (!referencedFolders.TryGetValue(id, out List<PWTrFolder> folders))
            {
                return;
            }
            foreach (var item in folders)
            {
                // New folders with an empty Uri never match here, because every old folder has a
                // Uri.
                if (newItems != null && newItems.FirstOrDefault(x => x.Uri == item.Uri) != null)
                {
                    DeleteFolders(newItems, referencedFolders, item.Id, saveDraftRequest);
                }
                else
                {
                    saveDraftRequest.AddFolderToDelete(new Guid(item.Uri));
                }
            }
        }

        /// <summary>
        /// Deletes the old documents that are not ignored and have no matching saved document among
        /// the new ones. Ignored documents are left out on both sides, since they live in the JSON
        /// attribute and not as package items.
        /// </summary>
        private void DeleteDocuments(IEnumerable<PWTrDocument> oldItems, IEnumerable<PWTrDocument> newItems, Operations.SaveDraftRequest saveDraftRequest)
        {
            if (oldItems == null)
            {
                return;
            }
            IEnumerable<IGuidObject> deletedItems = newItems == null ? oldItems.Where(x => x.DocumentType != PWTrDocType.Ignored) :
                oldItems.Where(x => x.DocumentType != PWTrDocType.Ignored).Except(newItems.Where(x => x.Id != Guid.Empty && x.DocumentType != PWTrDocType.Ignored), new ObjectGuidComparer());
            foreach (var item in deletedItems)
            {
                saveDraftRequest.AddItemToDelete(item.Id);
            }
        }

        /// <summary>
        /// The root is written with the indexer, while other folders use Add, so a repeated
        /// non-root id throws. Folders without a Uri are left out. The first folder pass adds them
        /// later.
        /// </summary>
        private Dictionary<int, Guid> BuildMap(PWTrFolder[] folders, Guid rootId)
        {
            var map = new Dictionary<int, Guid>(folders?.Length ?? 0);
            if (folders == null)
            {
                return map;
            }
            foreach (PWTrFolder folder in folders)
            {
                if (folder.ParentId == -1)
                {
                    map[folder.Id] = rootId;
                } else if(!string.IsNullOrEmpty(folder.Uri))
                {
                    map.Add(folder.Id, new Guid(folder.Uri));
                }
            }
            return map;
        }

        /// <summary>
        /// Groups items under their parent key and keeps their original order. Items for which
        /// hasParent is false, meaning roots, are left out. getParentId is called only after
        /// hasParent passes.
        /// </summary>
        private Dictionary<TKey, List<T>> BuildTree<T, TKey>(T[] folders, Func<T, TKey> getParentId, Func<T, bool> hasParent)
        {
            var dict = new Dictionary<TKey, List<T>>();
            if (folders == null)
            {
                return dict;
            }

            foreach (T folder in folders)
            {
                if (hasParent(folder))
                {
                    if (dict.TryGetValue(getParentId(folder), out List<T> list))
                    {
                        list.Add(folder);
                    }
                    else
                    {
                        dict.Add(getParentId(folder), new List<T> { folder });
                    }
                }
            }
            return dict;
        }

        /// <summary>
        /// Visits folders parent first. The action runs for each non-root folder that matches the
        /// predicate, before its children are visited. The child type is set as follows: folder id
        /// 1 is Metadata, children of Metadata or Regular folders are Regular, and all others are
        /// User. For example, root, then folder 1 (Metadata), then its child (Regular), while the
        /// root's other children are User.
        /// </summary>
        private void CreateUpdateFolders(PWTrFolder folder, PackageFolderType type, Dictionary<int, List<PWTrFolder>> referencedFolders, Func<PWTrFolder, bool> predicate, Action<OutgoingPackageFolder, PWTrFolder> action)
        {
            if (folder.ParentId != -1 && predicate(folder))
            {
                OutgoingPackageFolder packageFolder = new OutgoingPackageFolder
                {
                    Name = folder.Name,
                    Type = type,
                    ParentFolder = Guid.Empty != m_folderIdToGuid[folder.ParentId] ? new OutgoingPackageFolder
                    {
                        Id = m_folderIdToGuid[folder.ParentId]
                    } : null,
                };
                action(packageFolder, folder);
            }

            if (!referencedFolders.TryGetValue(folder.Id, out List<PWTrFolder> subfolder))
            {
                return;
            }
            foreach (PWTrFolder folder2 in subfolder)
            {
                PackageFolderType type2 = PackageFolderType.User;
                if (folder2.Id == 1)
                {
                    type2 = PackageFolderType.Metadata;
                }
                else if (type == PackageFolderType.Metadata || type == PackageFolderType.Regular)
                {
                    type2 = PackageFolderType.Regular;
                }
                CreateUpdateFolders(folder2, type2, referencedFolders, predicate, action);
            }
        }

        /// <summary>
        /// Builds the attributes and the package item for each document that matches the predicate.
        /// The document's own Id goes to the action, and it is Guid.Empty for new documents.
        /// </summary>
        private void CreateUpdateDocuments(PWTrDocument[] newDocs, Func<PWTrDocument, bool> predicate, ICollection<TransmittalPWAttribute> viewColumns, Action<OutgoingPackageItem, Guid> action, Dictionary<Guid, string> documentMonikers = null)
        {
            foreach (PWTrDocument doc in newDocs.Where(predicate))
            {
                var attributes = CreatePackageItemAttributes(viewColumns, doc);
                var packageItem = CreatePackageItem(doc, documentMonikers, attributes.ToArray(), (int folderIntId) => m_folderIdToGuid[folderIntId]);

                action(packageItem, doc.Id);
            }
        }

        /// <summary>
        /// Pairs each display value with the view column at the same position. Values whose column
        /// is skipped come back null and are dropped. The counter advances inside the Select, which
        /// ToList runs once.
        /// </summary>
        private List<OutgoingPackageItemAttribute> CreatePackageItemAttributes(IEnumerable<TransmittalPWAttribute> viewColumns, PWTrDocument doc)
        {
            var columnIndex = 0;
            var packageItemAttributes = doc.DisplayValues.Select(attr => CreateOutgoingPackageItemAttribute(viewColumns, attr, columnIndex++)).Where(attribute => null != attribute).ToList();

            // All returns true on an empty list, so a document left with no usable attributes also
            // throws.
            if (packageItemAttributes.All(a => string.IsNullOrEmpty(a.Value)))
            {
                throw new System.Exception("Package contains at least one document with no single attribute defined");
            }

            return packageItemAttributes;
        }

        /// <summary>
        /// File is built only when a moniker dictionary is passed. If a moniker is found, the file
        /// gets no Id and uses the moniker as its Url and PwSequenceNo as its Revision. Otherwise
        /// it points at the existing FileId and FileUri. Without a dictionary, File stays null.
        /// </summary>
        private OutgoingPackageItem CreatePackageItem(PWTrDocument doc, Dictionary<Guid, string> documentMonikers, OutgoingPackageItemAttribute[] attributes, Func<int, Guid> getFolderGuid)
        {
            BTSTypes.File file = null;
            if (documentMonikers != null)
            {
                if (documentMonikers.TryGetValue(doc.PwItemId, out string moniker))
                {
                    file = new BTSTypes.File
                    {
                        Name = doc.FileName,
                        Url = moniker,
                        Revision = doc.PwSequenceNo
                    };
                }
                else
                {
                    file = new BTSTypes.File
                    {
                        Id = doc.FileId,
                        Name = doc.FileName,
                        Url = doc.FileUri
                    };
                }
            }

            return new OutgoingPackageItem
            {
                Id = doc.Id,
                Type = doc.DocumentType == PWTrDocType.Reference ? PackageItemType.Reference : PackageItemType.Regular,
                Folder = new OutgoingPackageFolder
                {
                    Id = getFolderGuid(doc.FolderId)
                },
                File = file,
                ExternalId = PWHelper.GetExternalDocId(doc.PwItemId),
                Attributes = attributes,
                Name = doc.Name
            };
        }

        /// <summary>
        /// ElementAt throws if there are fewer columns than display values. A column that has
        /// neither a template id nor a sequence number, or that is tied to upload time, gives null.
        /// A sequence number takes priority, and otherwise the template id is used with -1 as the
        /// sequence number.
        /// </summary>
        private OutgoingPackageItemAttribute CreateOutgoingPackageItemAttribute(IEnumerable<TransmittalPWAttribute> viewColumns, PWTrDocumentAttribute attr, int columnIndex)
        {
            TransmittalPWAttribute viewColumn = viewColumns.ElementAt(columnIndex);
            if (!viewColumn.HasTemplateId() && !viewColumn.HasSequenceNumber())
            {
                return null;
            }
            if (viewColumn.FileSystemAssociation == AttributeFileAssociation.UploadTime)
            {
                return null;
            }

            OutgoingPackageItemAttributeTemplate outAttrTemplate = new OutgoingPackageItemAttributeTemplate();
            if (viewColumn.HasSequenceNumber())
            {
                outAttrTemplate.SequenceNumber = viewColumn.GetSequenceNumber();
            }
            else
            {
                outAttrTemplate.Id = viewColumn.GetTemplateId();
                outAttrTemplate.SequenceNumber = -1;
            }

            return new OutgoingPackageItemAttribute
            {
                Value = attr.Value.ToString(),
                PackageItemAttributeTemplate = outAttrTemplate
            };
        }
    }
}
