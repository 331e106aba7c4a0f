/*
 * Turns an edited transmittal into one batched save-draft request against the repository client,
 * then returns the transmittal as read back from the server. Create and Update both check the
 * input folder tree and documents, convert the header into an outgoing package and register
 * cover-letter templates when needed. They then fill a SaveDraftRequest with folder creations,
 * renames and deletions, item creations, moves and attribute values, and recipient changes.
 * Integer folder ids are turned into package Guids through the FolderIdToGuid field, which each
 * call rebuilds before any folder or document work reads it. After saving, the package and its
 * recipients are fetched in one multipart call, and documents of the ignored type are stored
 * separately as a JSON package attribute.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using BRIRIBEX.Model.Enum;

using ProjectWise;

using BTSTypes;
using BTSTypes.Operations;
using WSGSharp;
namespace TransmittalLib.Helpers
{
    using TransmittalTypes;

    /// <summary>
    /// Each Create or Update call overwrites FolderIdToGuid, so calls that overlap on one instance
    /// would read each other's map.
    /// </summary>
    internal class PackageUpdater
    {
        /// <summary>
        /// Client used to build requests, batch them in multipart calls and save drafts.
        /// </summary>
        private readonly Repository WsgClient;
        /// <summary>
        /// Maps a transmittal folder's integer Id to a package folder Guid. The root maps to the
        /// existing root Guid, or to Guid.Empty on create. Existing folders map to their Uri parsed
        /// as a Guid. New folders gain an entry only when the create pass generates their draft
        /// Guid.
        /// </summary>
        private Dictionary<int, Guid> FolderIdToGuid;

        public PackageUpdater(Repository wsgClient)
        {
            WsgClient = wsgClient;
        }

        /// <summary>
        /// The old transmittal is checked only when one is given, so Create can pass null. Either
        /// check throws ArgumentException on failure.
        /// </summary>
        private void Verify(PWTransmittal oldTr, PWTransmittal newTr)
        {
            if (oldTr != null)
                Verify(oldTr);
            Verify(newTr);
        }

        /// <summary>
        /// Accepts the folder list only as a single rooted tree. Non-empty Uris must be unique
        /// Guids and Ids must be unique. Every non-root ParentId must name an existing folder,
        /// exactly one folder has ParentId -1, and no folder is its own parent.
        /// </summary>
        private bool VerifyFolders(PWTrFolder[] folders)
        {
            if (folders.Where(x => !string.IsNullOrEmpty(x.Uri)).GroupBy(x => x.Uri).Select(grp => grp.First()).Count() != folders.Where(x => !string.IsNullOrEmpty(x.Uri)).Count())
                return false;
            if (folders.GroupBy(x => x.Id).Select(grp => grp.First()).Count() != folders.Length)
                return false;
            if (folders.Where(folder => folder.ParentId != -1).Any(folder => folders.FirstOrDefault(x => x.Id == folder.ParentId) == null))
                return false;

            if (folders.Count(folder => folder.ParentId == -1) != 1)
                return false;

            if (folders.Where(x => !string.IsNullOrEmpty(x.Uri)).Any(x => !Guid.TryParse(x.Uri, out Guid testGuid)))
                return false;

            if (folders.Any(folder => folder.ParentId == folder.Id))
                return false;

            // Walking down from the root catches what the pairwise checks miss. A folder reached
            // twice fails inside the walk, and a cycle that never reaches the root is left out.
            // For example, with root 0 and folders 2 and 3 naming each other as parents, every
            // check above passes, but refs ends with 1 entry against an array of 3.
            var refs = new SortedSet<int>();
            if (!CollectReferencedFolders(folders, refs, -1)) return false;
            if (refs.Count != folders.Length)
                return false;
            return true;
        }

        /// <summary>
        /// Depth-first walk that adds each child of id to refs. It returns false as soon as an Id
        /// is added twice, which also stops the recursion from repeating a subtree.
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
        /// An absent or empty document list always passes. Otherwise folders must exist, non-empty
        /// ItemIds must be unique, and every document's FolderId must name a folder.
        /// </summary>
        private bool VerifyDocuments(PWTrFolder[] folders, PWTrDocument[] docs)
        {
            if (docs == null || !docs.Any())
                return true;

            if (folders == null)
                return false;

            // Documents with a Guid.Empty ItemId are new, so several of them may share that value
            // without counting as duplicates.
            if (docs.Where(doc => doc.ItemId != System.Guid.Empty).GroupBy(doc => doc.ItemId).Select(grp => grp.First()).Count() != docs.Where(doc => doc.ItemId != System.Guid.Empty).Count())
                return false;

            if (docs.Any(doc => folders.FirstOrDefault(x => x.Id == doc.FolderId) == null))
                return false;

            return true;
        }

        /// <summary>
        /// Folder checks run only when folders are present. Documents without folders then fail in
        /// VerifyDocuments, unless there are no documents.
        /// </summary>
        private void Verify(PWTransmittal tr)
        {
            if (tr.Folders != null)
            {
                if (!VerifyFolders(tr.Folders))
                    throw new ArgumentException("pwTransmittal.Folders");
            }
            if (!VerifyDocuments(tr.Folders, tr.Documents))
                throw new ArgumentException("documents");
        }

        /// <summary>
        /// Registers a new cover-letter template only when the new one has no Id and its file is
        /// local. The resulting template Id is written into the package template that later feeds
        /// the save request.
        /// </summary>
        private void UpdateCoverLetterTemplate(string repositoryId, Guid projectId, ProjectCoverLetterTemplate oldTemplate, ProjectCoverLetterTemplate newTemplate, ProjectCoverLetterTemplate packageTemplate)
        {
            if (oldTemplate != null && oldTemplate.File == null)
                throw new ArgumentException("oldTemplate.File");
            if (newTemplate != null && newTemplate.File == null)
                throw new ArgumentException("newTr.CoverLetterTemplate.File");

            // No upload is needed for a null template, one that already has a server Id, or a
            // non-local file. In those cases packageTemplate keeps the values copied by
            // PackageFrom.
            if (newTemplate == null || newTemplate.Id != System.Guid.Empty || newTemplate.File.SourceType != FileSourceType.Local)
                return;

            if (oldTemplate != null && oldTemplate.File.SourceType == newTemplate.File.SourceType && oldTemplate.File.Url == newTemplate.File.Url)
            {
                //pw file id is the same => no update required
                packageTemplate.Id = oldTemplate.Id;
                return;
            }

            // The file creation and the template creation go in one multipart call. The file
            // request is added first, and the template request refers to it through the file
            // request's TemporaryId.
            var requests = new List<ICrudRequestMessage>();
            var fileRequest = WsgClient.Files.CreateRequest(repositoryId, newTemplate.File.Url, newTemplate.File.Name, 0, FileSourceType.Local);
            requests.Add(fileRequest);

            var coverletterRequest = WsgClient.ProjectCoverLetterTemplates.CreateRequest(repositoryId, projectId, fileRequest.TemporaryId, null);
            requests.Add(coverletterRequest);

            WsgClient.ExecuteMultipartRequest(requests);

            // The response Id exists only once ExecuteMultipartRequest has run.
            packageTemplate.Id = coverletterRequest.Response.Id;
        }

        /// <summary>
        /// Returns the template Id for a new package. That is null without a template, the existing
        /// Id when one is set, and otherwise the Id of a template created from the file. The file
        /// keeps its own source type here, while the update path uploads only local files.
        /// </summary>
        private Guid? CreateCoverLetterTemplate(string repositoryId, Guid projectId, ProjectCoverLetterTemplate newTemplate)
        {
            if (newTemplate == null)
                return null;

            if (newTemplate.Id != Guid.Empty)
                return newTemplate.Id;
            if (newTemplate.File == null)
                throw new ArgumentException("coverletter");

            var requests = new List<ICrudRequestMessage>();
            var fileRequest = WsgClient.Files.CreateRequest(repositoryId, newTemplate.File.Url, newTemplate.File.Name, 0, newTemplate.File.SourceType);
            requests.Add(fileRequest);

            var coverletterRequest = WsgClient.ProjectCoverLetterTemplates.CreateRequest(repositoryId, projectId, fileRequest.TemporaryId, null);
            requests.Add(coverletterRequest);

            WsgClient.ExecuteMultipartRequest(requests);

            return coverletterRequest.Response.Id;
        }

        /// <summary>
        /// Fills saveDraftRequest with every folder and item change, in a fixed order. The order
        /// is: document deletions, folder creations, folder renames, item moves and attribute
        /// updates, new items, and last, folder deletions.
        /// </summary>
        private void UpdateDocFolders(PWTrFolder[] oldFolders, PWTrFolder[] newFolders, Dictionary<int, List<PWTrFolder>> referencedFolders, PWTrFolder oldRoot,
            IEnumerable<PWTrDocument> oldDocs, PWTrDocument[] newDocs, SaveDraftRequest saveDraftRequest, IEnumerable<TransmittalTypes.TransmittalPWAttribute> viewColumns)
        {
            #region delete
            DeleteDocuments(oldDocs, newDocs, saveDraftRequest);
            #endregion
            if (newFolders != null)
            {
                {
                    // The create pass walks the tree from the root and handles folders with no
                    // Uri. It runs before the rename and document passes because it adds the new
                    // folders' generated Guids to FolderIdToGuid. The child folders and documents
                    // read those Guids.
                    var rootFolder = newFolders.First(x => x.ParentId == -1);
                    //create
                    CreateUpdateFolders(rootFolder, PackageFolderType.TransmittalRoot, referencedFolders, x => string.IsNullOrEmpty(x.Uri),
                        (packageItem, folder) =>
                        {
                            // The Guid is generated locally so that children created later in the
                            // same request can name this folder as their parent.
                            var draftFolder = new DraftFolder
                            {
                                Id = Guid.NewGuid(),
                                Name = packageItem.Name,
                                ParentId = packageItem.ParentFolder?.Id,
                                Type = packageItem.Type
                            };
                            saveDraftRequest.Folders.Add(draftFolder);
                            FolderIdToGuid.Add(folder.Id, draftFolder.Id);
                        });
                }

                {
                    // The rename pass sends the current name of every non-root folder that already
                    // has a Uri, whether or not the name changed.
                    var rootFolder = newFolders.First(x => x.ParentId == -1);
                    //update
                    CreateUpdateFolders(rootFolder, PackageFolderType.TransmittalRoot, referencedFolders, x => !string.IsNullOrEmpty(x.Uri),
                        (packageItem, folder) =>
                        {
                            //rename
                            saveDraftRequest.FoldersToRename.Add(new DraftFolderToRename
                            {
                                Id = new Guid(folder.Uri),
                                Name = packageItem.Name
                            });
                        });
                }
            }

            if (newDocs != null)
            {
                //update or create
                CreateUpdateDocuments(newDocs, (doc) => doc.ItemId != Guid.Empty && doc.DocumentType != PWTrDocType.Ignored, viewColumns, (packageItem, uri) =>
                {
                    // Existing items are matched to old documents by ItemId. A move is recorded
                    // only when the item switched between reference and document, or when its
                    // folder Guid differs from the old folder's mapped Guid.
                    var oldDoc = oldDocs.SingleOrDefault(d => d.ItemId == packageItem.Id);
                    var move = new ItemToMove { Id = packageItem.Id };
                    if (oldDoc != null && ((oldDoc.DocumentType == PWTrDocType.Reference) != (packageItem.Type == PackageItemType.PwDocumentReference)))
                        move.Type = packageItem.Type;

                    // If the old folder has no entry in FolderIdToGuid, the item counts as moved
                    // and is sent to its new folder Guid.
                    if (oldDoc != null && (!FolderIdToGuid.TryGetValue(oldDoc.FolderId, out var oldFolderGuid) || oldFolderGuid != packageItem.Folder.Id))
                        move.FolderId = packageItem.Folder.Id;

                    if (move.Type.HasValue || move.FolderId.HasValue)
                        saveDraftRequest.ItemsToMove.Add(move);

                    // Attributes built from the old document are passed in, so values that have
                    // not changed are skipped rather than written again.
                    var attrs = CreatePackageItemAttributes(viewColumns, oldDoc);
                    UpdateOrCreateItemAttributes(saveDraftRequest, uri, packageItem, attrs);
                });

                //create
                var documentMonikers = GetMonikers(newDocs.Where((doc) => doc.ItemId == Guid.Empty && doc.DocumentType != PWTrDocType.Ignored));

                // New items need a file. A file without an Id, which includes every file built
                // from a moniker, gets a new local File entry in the request. A non-empty FileId
                // is reused as it is.
                CreateUpdateDocuments(newDocs, x => x.ItemId == Guid.Empty && x.DocumentType != PWTrDocType.Ignored, viewColumns, (packageItem, uri) =>
                {
                    Guid fileId;
                    //if exsiting document (ProjectWise documentId) then create a new file. Other wise use the same file. ProjectWise ignored objects have FileId and ProjectWiseId = 00000...
                    if (packageItem.File.Id != Guid.Empty)
                        fileId = packageItem.File.Id;
                    else
                    {
                        fileId = Guid.NewGuid();
                        var file = new File
                        {
                            Id = fileId,
                            SourceType = FileSourceType.Local,
                            Name = packageItem.File.Name,
                            Url = packageItem.File.Url,
                            Revision = packageItem.File.Revision
                        };
                        saveDraftRequest.Files.Add(file);
                    }

                    // A Guid.Empty folder, which is what the root maps to on create, becomes a
                    // null FolderId.
                    var draftItem = new DraftItem
                    {
                        Id = Guid.NewGuid(),
                        FolderId = Guid.Empty != packageItem.Folder.Id ? packageItem.Folder.Id : (Guid?)null,
                        Type = packageItem.Type,
                        FileId = fileId,
                        ExternalId = packageItem.ExternalId,
                    };
                    saveDraftRequest.Items.Add(draftItem);

                    // No old attributes are passed, so every attribute value of a new item is
                    // written.
                    UpdateOrCreateItemAttributes(saveDraftRequest, draftItem.Id, packageItem);
                }, documentMonikers);
            }

            // Folder deletion runs last and walks the old tree from the old root's Id.
            if (oldFolders != null && oldFolders.Any())
            {
                var tree = BuildTree(oldFolders, x => x.ParentId, x => x.ParentId != -1);
                DeleteFolders(newFolders, tree, oldRoot.Id, saveDraftRequest);
            }
        }

        /// <summary>
        /// Resolves documents with a non-empty PwItemId to moniker strings of the read-only
        /// resource type, keyed by PwItemId. With no such documents it returns an empty map without
        /// opening the active datasource.
        /// </summary>
        private static Dictionary<Guid, string> GetMonikers(IEnumerable<PWTrDocument> newDocs)
        {
            var pwdocs = newDocs.Where(doc => doc.PwItemId != Guid.Empty).Select(doc => new DocumentId(doc.PwItemId)).ToArray();

            if (!pwdocs.Any())
                return new Dictionary<Guid, string>();
            var datasource = Datasource.CreateFromActive();
            var monikers = Moniker.CreateFrom(datasource, pwdocs);

            // ToDictionary throws ArgumentException if the same PersistentId appears twice.
            return monikers.ToDictionary(m => m.Document.PersistentId, m => m.ToString(Moniker.ResourceType.WIPASiteReadOnly));
        }

        /// <summary>
        /// Pairs each transmittal folder Id with a saved package folder Guid. Both trees are walked
        /// together from the root, matching children by Name.
        /// </summary>
        private void GetMapFolderIntIdToGuid(Dictionary<int, List<PWTrFolder>> folders, int rootId, Dictionary<Guid, List<OutgoingPackageFolder>> outgoingPackageFolders, OutgoingPackageFolder rootFolder, Dictionary<int, Guid> map)
        {
            map.Add(rootId, rootFolder.Id);

            if (!folders.TryGetValue(rootId, out var children))
                return;

            foreach (var folder in children)
            {
                // The indexer throws if the saved parent has no children listed. Single throws
                // unless exactly one saved child has this folder's name.
                var outGoingFolder = outgoingPackageFolders[rootFolder.Id].Single(x => x.Name == folder.Name);
                GetMapFolderIntIdToGuid(folders, folder.Id, outgoingPackageFolders, outGoingFolder, map);
            }
        }

        /// <summary>
        /// Replaces the package's IgnoredItems JSON attribute. The old attribute is always deleted
        /// first. When ignored documents remain, a new attribute holding their serialized package
        /// items is created. Returns the attribute array to put on the fetched package.
        /// </summary>
        private OutgoingPackageAttribute[] CreateUpdateIgnoredDocuments(OutgoingPackageFolder[] outgoingPackageFolders, Dictionary<int, List<PWTrFolder>> referencedfolders, PWTrFolder[] folders, PWTrDocument[] newDocs, PackageId id, OutgoingPackageAttribute[] attributes, TransmittalPWAttribute[] viewColumns)
        {
            var ignoredItemsAttr = attributes.FirstOrDefault(x => x.Name == "IgnoredItems" && x.DataType == AttributeDataType.Json);
            if (ignoredItemsAttr != null)
                WsgClient.OutgoingPackageAttributes.Delete(id.BentleyConnectKey, ignoredItemsAttr.Id);

            PWTrDocument[] ignoredDocs = newDocs?.Where(x => x.DocumentType == PWTrDocType.Ignored).ToArray();
            if (ignoredDocs == null || !ignoredDocs.Any())
            {
                if (ignoredItemsAttr != null)
                    return attributes.Where(x => x != ignoredItemsAttr).ToArray();
                return attributes;
            }
            // Saved folders are grouped by parent Guid, so this map uses the Guids of the folders
            // as saved rather than FolderIdToGuid. A saved root has a null ParentFolder and is
            // never grouped.
            var tree = BuildTree(outgoingPackageFolders, x => x.ParentFolder.Id, x => x.ParentFolder != null);

            var map = new Dictionary<int, Guid>(referencedfolders.Count);
            // Single throws unless the input has exactly one root and the saved folders exactly
            // one parentless TransmittalRoot.
            GetMapFolderIntIdToGuid(referencedfolders, folders.Single(x => x.ParentId == -1).Id, tree, outgoingPackageFolders.Single(x => x.ParentFolder == null && x.Type == PackageFolderType.TransmittalRoot), map);

            // Every ignored document's display values lose their AttributeId before the items are
            // built and serialized.
            foreach (var doc in ignoredDocs)
            {
                foreach (var attr in doc.DisplayValues)
                    attr.AttributeId = Guid.Empty;
            }

            var documentMonikers = GetMonikers(ignoredDocs);
            var viewDataPackageItems = ignoredDocs.Select(doc => CreatePackageItem(doc, documentMonikers, CreatePackageItemAttributes(viewColumns, doc).ToArray(), (folderIntId) => map[folderIntId])).ToArray();

            // Null members are left out of the JSON.
            var files = Newtonsoft.Json.JsonConvert.SerializeObject(viewDataPackageItems, new Newtonsoft.Json.JsonSerializerSettings { NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore });
            var ignoredItemAttr = WsgClient.OutgoingPackageAttributes.Create(id.BentleyConnectKey, "IgnoredItems", AttributeDataType.Json, files, id.Id);

            // When an old attribute existed, its entry in the array is updated in place with the
            // new value and Id. Otherwise the new attribute is appended to a copy of the array.
            if (ignoredItemsAttr != null)
            {
                ignoredItemsAttr.Value = files;
                ignoredItemsAttr.Id = ignoredItemAttr.Id;
            }
            else
            {
                var newAttributes = new List<OutgoingPackageAttribute>(attributes) { ignoredItemAttr };
                attributes = newAttributes.ToArray();
            }
            return attributes;
        }

        /// <summary>
        /// Queues one DraftAttribute per package attribute, skipping any whose template Id and
        /// value both match an entry in oldAttrs. A null Attributes array queues nothing.
        /// </summary>
        private void UpdateOrCreateItemAttributes(SaveDraftRequest saveDraftRequest, Guid packageItemId, OutgoingPackageItem packageItem, List<OutgoingPackageItemAttribute> oldAttrs = null)
        {
            if (saveDraftRequest == null) throw new ArgumentNullException(nameof(saveDraftRequest));
            if (packageItem == null) throw new ArgumentNullException(nameof(packageItem));

            if (packageItem.Attributes == null)
                return;

            foreach (var attr in packageItem.Attributes)
            {
                // Values are compared as exact strings, so a change in case alone still counts as
                // a change.
                if (oldAttrs != null && oldAttrs.Any(x => x.PackageItemAttributeTemplate.Id == attr.PackageItemAttributeTemplate.Id && x.Value.Equals(attr.Value)))
                    continue;

                saveDraftRequest.Attributes.Add(new DraftAttribute { Value = attr.Value, ItemId = packageItemId, TemplateSequenceNumber = null, TemplateId = attr.PackageItemAttributeTemplate.Id });
            }
        }

        /// <summary>
        /// Deletes old recipients that have a Uri no new recipient shares. Then it queues each new
        /// recipient: existing ones only when acknowledge, respond or comment changed, and new ones
        /// with the person's details.
        /// </summary>
        private void UpdateRecipients(IEnumerable<PWTrRecipient> oldRecipients, IEnumerable<PWTrRecipient> newRecipients, SaveDraftRequest saveDraftRequest)
        {
            //delete
            saveDraftRequest.AddRecipientsToDelete(oldRecipients.Where(x => !string.IsNullOrEmpty(x.Uri)).Except(newRecipients, new ObjectUriComparer()).Select(x => Guid.Parse(x.Uri)));

            //create, update
            foreach (var recipient in newRecipients)
            {
                var draftRecipient = new DraftRecipient
                {
                    Comment = recipient.Comment,
                    IsAcknowledgeRequired = recipient.NeedsToAcknowledge,
                    IsResponseRequired = recipient.NeedsToRespond
                };

                if (!string.IsNullOrEmpty(recipient.Uri))
                {
                    // SingleOrDefault throws if two old recipients share the Uri. An existing
                    // recipient with no old match is still sent as an update.
                    var r = oldRecipients.SingleOrDefault(x => x.Uri == recipient.Uri);
                    if (r != null && r.NeedsToAcknowledge == recipient.NeedsToAcknowledge && r.NeedsToRespond == recipient.NeedsToRespond && r.Comment == recipient.Comment)
                        continue;
                    draftRecipient.Id = Guid.Parse(recipient.Uri);
                }
                else
                {
                    // New recipients are built from the person record. Only the first membership's
                    // job title is used.
                    draftRecipient.PersonEmail = recipient.Person.Email;
                    draftRecipient.PersonName = recipient.Person.FirstName;
                    draftRecipient.PersonRole = recipient.Person.Role;

                    var member = recipient.Person.Membership.FirstOrDefault();
                    if (member != null)
                        draftRecipient.PersonRoleTitle = member.JobTitle;

                    draftRecipient.PersonSurname = recipient.Person.LastName;

                    // Project link and invite ids are copied only when they are set and are not
                    // Guid.Empty.
                    if (recipient.Person.ProjectLinkId.HasValue)
                    {
                        var tmp = Guid.Empty;
                        if (!recipient.Person.ProjectLinkId.HasValue || tmp != recipient.Person.ProjectLinkId.Value)
                            draftRecipient.ProjectLinkId = recipient.Person.ProjectLinkId.Value;
                    }

                    if (recipient.Person.LinkInviteId.HasValue)
                    {
                        Guid tmp = Guid.Empty;
                        if (!recipient.Person.LinkInviteId.HasValue || tmp != recipient.Person.LinkInviteId.Value)
                            draftRecipient.LinkInviteId = recipient.Person.LinkInviteId.Value;
                    }
                }
                saveDraftRequest.Recipients.Add(draftRecipient);
            }
        }

        /// <summary>
        /// Applies the changes from oldTr to newTr onto the existing draft, then returns the
        /// transmittal as read back from the server.
        /// </summary>
        public PWTransmittal Update(string repositoryId, Guid projectId, PWTransmittal oldTr, PWTransmittal newTr, string currentUser)
        {
            if (!newTr.Id.HasValue)
                throw new ArgumentException("pwTransmittal.Id");

            Verify(oldTr, newTr);

            // Every old folder must already have a Uri, and every old non-ignored document an
            // ItemId, because deletions and moves address them by those ids.
            if (oldTr.Folders != null)
            {
                if (oldTr.Folders.Any(x => string.IsNullOrEmpty(x.Uri)))
                    throw new ArgumentException("oldTr.Folders");
            }
            if (oldTr.Documents != null)
            {
                if (oldTr.Documents.Any(x => x.ItemId == Guid.Empty && x.DocumentType != PWTrDocType.Ignored))
                    throw new ArgumentException("oldTr.Documents");
            }

            var package = PackageFrom(newTr);

            // Runs before the request is built because it may put a newly created template's Id
            // into package.CoverLetterTemplate.
            UpdateCoverLetterTemplate(repositoryId, projectId, oldTr.CoverLetterTemplate, newTr.CoverLetterTemplate, package.CoverLetterTemplate);

            // Header fields are sent only when one of these differs. Otherwise the request carries
            // the package id alone. For example, changing only a recipient comment leaves the
            // header untouched.
            bool isPackageChanged =
                (oldTr.Subject != newTr.Subject
                || oldTr.Classification != newTr.Classification
                || oldTr.Purpose.Id != newTr.Purpose.Id
                || oldTr.Comment != newTr.Comment
                || oldTr.IssueDueDate.Date != newTr.IssueDueDate.Date
                || oldTr.IssueDueDate.ReminderNumDays != newTr.IssueDueDate.ReminderNumDays
                || oldTr.AcknowledgementDueDate.Date != newTr.AcknowledgementDueDate.Date
                || oldTr.AcknowledgementDueDate.ReminderNumDays != newTr.AcknowledgementDueDate.ReminderNumDays
                || oldTr.AcknowledgementDueDate.NumDays != newTr.AcknowledgementDueDate.NumDays
                || oldTr.ResponseDueDate.ReminderNumDays != newTr.ResponseDueDate.ReminderNumDays
                || oldTr.ResponseDueDate.Date != newTr.ResponseDueDate.Date
                || oldTr.ResponseDueDate.NumDays != newTr.ResponseDueDate.NumDays
                || oldTr.CoverLetterTemplate?.Id != newTr.CoverLetterTemplate?.Id
                || oldTr.DxmRowId != newTr.DxmRowId
                || newTr.IsDxMatrixChanged);

            // A null IssueDueDate becomes DateTime.MinValue. The matrix row id is sent only when
            // the row changed or is flagged as changed.
            var saveDraftRequest = !isPackageChanged ? new SaveDraftRequest(newTr.Id.Value) :
                new SaveDraftRequest(newTr.Id.Value,
                package.Name, null, newTr.Classification, package.PurposeTemplate.Id,
                package.Comment, package.IssueDueDate ?? DateTime.MinValue, package.IssueDueReminderDaysCount,
                package.AcknowledgeDueActiveType, package.AcknowledgeDueDate, package.AcknowledgeDueDaysAfterIssue, package.AcknowledgeDueReminderDaysCount,
                package.ResponseDueActiveType, package.ResponseDueDate, package.ResponseDueDaysAfterIssue, package.ResponseDueReminderDaysCount, coverLetterTemplateId: package.CoverLetterTemplate?.Id,
                dxMatrixRowId: (oldTr.DxmRowId != newTr.DxmRowId || newTr.IsDxMatrixChanged) ? package.DxMatrixRow.Id : (Guid?)null);

            // Single throws unless exactly one old folder is a root. Its Uri becomes the Guid the
            // new root maps to.
            var rootFolder = oldTr.Folders?.Single(x => x.ParentId == -1);
            // FolderIdToGuid is rebuilt here, before UpdateDocFolders reads it.
            FolderIdToGuid = BuildMap(newTr.Folders, rootFolder == null ? Guid.Empty : new Guid(rootFolder.Uri));
            // The tree maps a ParentId to its child folders. The root is no folder's child.
            var tree = BuildTree(newTr.Folders, x => x.ParentId, x => x.ParentId != -1);

            var viewColumns = newTr.ViewData == null ? new TransmittalPWAttribute[0] : newTr.ViewData.columns;

            UpdateDocFolders(oldTr.Folders, newTr.Folders, tree, rootFolder, oldTr.Documents, newTr.Documents, saveDraftRequest, viewColumns);
            UpdateRecipients(oldTr.Recipients, newTr.Recipients, saveDraftRequest);

            //Save draft
            WsgClient.Operations.SaveDraft(repositoryId, saveDraftRequest);

            //Get Transmittal => id, revision, date

            var packageId = PackageId.Create(repositoryId, newTr.Id.Value);

            // The package and recipient reads go out together in one multipart call after
            // SaveDraft returns.
            var getPackageReq = TransmittalLibrary.GetPackage(WsgClient, packageId);
            var requests = new List<ICrudRequestMessage>() { getPackageReq };

            var outGoingPackageRecipients = TransmittalLibrary.GetOutgoingPackageRecipientsRequest(WsgClient, packageId);
            requests.Add(outGoingPackageRecipients);

            WsgClient.ExecuteMultipartRequest(requests);

            // Ignored documents are stored after the save because the folder Guids they reference
            // come from the saved package.
            getPackageReq.Response.Attributes = CreateUpdateIgnoredDocuments(getPackageReq.Response.Folders, tree, newTr.Folders, newTr.Documents, packageId, getPackageReq.Response.Attributes, viewColumns);

            var recipients = outGoingPackageRecipients.Response;
            // Recipients replace the package's list only when the response is not null.
            if (recipients != null)
                getPackageReq.Response.PackageRecipients = recipients.ToArray();

            var transmittal = PWTransmittal.From(repositoryId, getPackageReq.Response);
            transmittal.CurrentUserEmail = currentUser;
            return transmittal;
        }

        /// <summary>
        /// Creates a new draft from newTr. Every folder must lack a Uri and every document an
        /// ItemId.
        /// </summary>
        public PWTransmittal Create(string repositoryId, Guid projectId, PWTransmittal newTr, string currentUser)
        {
            Verify(null, newTr);

            if (newTr.Folders != null)
            {
                if (newTr.Folders.Any(x => !string.IsNullOrEmpty(x.Uri)))
                    throw new ArgumentException("newTr.Folders");
            }
            if (newTr.Documents != null)
            {
                if (newTr.Documents.Any(x => x.ItemId != Guid.Empty))
                    throw new ArgumentException("newTr.Documents");
            }

            var package = PackageFrom(newTr);
            // The template is created before the draft so that its Id can go into the request.
            var coverLetterId = CreateCoverLetterTemplate(repositoryId, projectId, newTr.CoverLetterTemplate);

            // Passes Guid.Empty as the package id along with projectId, whereas Update passes the
            // existing id and no project.
            var saveDraftRequest = new SaveDraftRequest(Guid.Empty, package.Name, projectId, newTr.Classification, package.PurposeTemplate.Id,
                package.Comment, package.IssueDueDate, package.IssueDueReminderDaysCount,
                package.AcknowledgeDueActiveType, package.AcknowledgeDueDate, package.AcknowledgeDueDaysAfterIssue, package.AcknowledgeDueReminderDaysCount,
                package.ResponseDueActiveType, package.ResponseDueDate, package.ResponseDueDaysAfterIssue, package.ResponseDueReminderDaysCount, coverLetterTemplateId: coverLetterId, dxMatrixRowId: package.DxMatrixRow.Id);

            // The root maps to Guid.Empty, which CreateUpdateFolders and the item pass turn into a
            // null parent folder.
            FolderIdToGuid = BuildMap(newTr.Folders, Guid.Empty);

            var tree = BuildTree(newTr.Folders, x => x.ParentId, x => x.ParentId != -1);

            var viewColumns = newTr.ViewData == null ? new TransmittalPWAttribute[0] : newTr.ViewData.columns;

            // Empty old arrays and a null root mean nothing is deleted and every folder and
            // document is handled as new.
            UpdateDocFolders(new PWTrFolder[0], newTr.Folders, tree, null, new PWTrDocument[0], newTr.Documents, saveDraftRequest, viewColumns);
            UpdateRecipients(new PWTrRecipient[0], newTr.Recipients, saveDraftRequest);

            //Save draft
            var id = WsgClient.Operations.SaveDraft(repositoryId, saveDraftRequest);

            //Get Transmittal => id, revision, date
            var packageId = PackageId.Create(repositoryId, id);

            var requests = new List<ICrudRequestMessage>();
            var getPackageReq = TransmittalLibrary.GetPackage(WsgClient, packageId);
            requests.Add(getPackageReq);

            var outGoingPackageRecipients = TransmittalLibrary.GetOutgoingPackageRecipientsRequest(WsgClient, packageId);
            requests.Add(outGoingPackageRecipients);

            WsgClient.ExecuteMultipartRequest(requests);

            getPackageReq.Response.Attributes = CreateUpdateIgnoredDocuments(getPackageReq.Response.Folders, tree, newTr.Folders, newTr.Documents, packageId, getPackageReq.Response.Attributes, viewColumns);

            var recipients = outGoingPackageRecipients.Response;
            if (recipients != null)
                getPackageReq.Response.PackageRecipients = recipients.ToArray();

            var transmittal = PWTransmittal.From(repositoryId, getPackageReq.Response);
            transmittal.CurrentUserEmail = currentUser;
            return transmittal;
        }

        /// <summary>
        /// Copies the header into an OutgoingPackage. A ReminderNumDays of -1 becomes null.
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
                DxMatrixRow = new DxMatrixRow { Id = pwTransmittal.DxmRowId }
            };

            OutgoingPackage ret = package;

            // The template Id copied here may later be overwritten by UpdateCoverLetterTemplate.
            if (pwTransmittal.CoverLetterTemplate != null)
            {
                package.CoverLetterTemplate = new OutgoingPackageCoverLetterTemplate
                {
                    Id = pwTransmittal.CoverLetterTemplate.Id,
                    File = new File
                    {
                        Id = pwTransmittal.CoverLetterTemplate.File.Id,
                        Name = pwTransmittal.CoverLetterTemplate.File.Name,
                        SourceType = pwTransmittal.CoverLetterTemplate.File.SourceType,
                        Url = pwTransmittal.CoverLetterTemplate.File.Url,
                    }
                };
            }

            // Each due date is either a fixed date, when Date is set, or a count of days after
            // issue. For example, an acknowledgement with no Date and NumDays 5 yields
            // DaysCountAfterIssue with 5, and the fixed date stays unset.
            if (!pwTransmittal.AcknowledgementDueDate.Date.HasValue)
            {
                ret.AcknowledgeDueActiveType  = ActiveDueDateType.DaysCountAfterIssue;
                ret.AcknowledgeDueDaysAfterIssue = pwTransmittal.AcknowledgementDueDate.NumDays;
            }
            else
            {
                ret.AcknowledgeDueActiveType = ActiveDueDateType.FixedDate;
                ret.AcknowledgeDueDate = pwTransmittal.AcknowledgementDueDate.Date;
            }

            if (!pwTransmittal.ResponseDueDate.Date.HasValue)
            {
                ret.ResponseDueActiveType = ActiveDueDateType.DaysCountAfterIssue;
                ret.ResponseDueDaysAfterIssue = pwTransmittal.ResponseDueDate.NumDays;
            }
            else
            {
                ret.ResponseDueActiveType = ActiveDueDateType.FixedDate;
                ret.ResponseDueDate = pwTransmittal.ResponseDueDate.Date;
            }

            return ret;
        }

        /// <summary>
        /// Walks the old folder tree under id and deletes each child whose Uri no new folder has. A
        /// kept folder is searched further. A deleted one is not, so its descendants are not queued
        /// separately.
        /// </summary>
        private void DeleteFolders(IEnumerable<PWTrFolder> newItems, Dictionary<int, List<PWTrFolder>> referencedFolders, int id, SaveDraftRequest saveDraftRequest)
        {
            if (!referencedFolders.TryGetValue(id, out var children))
                return;

            foreach (var item in children)
            {
                if (newItems != null && newItems.FirstOrDefault(x => x.Uri == item.Uri) != null)
                {
                    DeleteFolders(newItems, referencedFolders, item.Id, saveDraftRequest);
                    continue;
                }
                saveDraftRequest.AddFolderToDelete(new Guid(item.Uri));
            }
        }

        /// <summary>
        /// Deletes old non-ignored documents whose ItemId no existing new document has. With no new
        /// list, every old non-ignored document is deleted.
        /// </summary>
        private void DeleteDocuments(IEnumerable<PWTrDocument> oldItems, IEnumerable<PWTrDocument> newItems, SaveDraftRequest saveDraftRequest)
        {
            if (oldItems == null)
                return;

            var deleteItems = newItems == null ? oldItems.Where(x => x.DocumentType != PWTrDocType.Ignored).Cast<IGuidObject>() :
                oldItems.Where(x => x.DocumentType != PWTrDocType.Ignored).Except(newItems.Where(x => x.ItemId != System.Guid.Empty && x.DocumentType != PWTrDocType.Ignored), new ObjectGuidComparer());

            foreach (var item in deleteItems)
                saveDraftRequest.AddItemToDelete(item.ItemId);
        }

        /// <summary>
        /// Maps the root to rootId and every existing folder to its Uri as a Guid. New folders are
        /// left out, for the create pass to add.
        /// </summary>
        private Dictionary<int, Guid> BuildMap(PWTrFolder[] folders, Guid rootId)
        {
            var map = new Dictionary<int, Guid>(folders != null ? folders.Length : 0);
            if (folders == null)
                return map;
            foreach (var folder in folders)
            {
                if (folder.ParentId == -1)
                    map[folder.Id] = rootId;
                else
                {
                    if (!string.IsNullOrEmpty(folder.Uri))
                    {
                        var id = new Guid(folder.Uri);
                        // Add throws on a duplicate Id, which VerifyFolders has already rejected.
                        map.Add(folder.Id, id);
                    }
                }
            }
            return map;
        }

        /// <summary>
        /// Groups items by parent key, leaving out items for which hasParent is false. The key is
        /// read only after hasParent passes, so a saved root's null ParentFolder is never
        /// dereferenced.
        /// </summary>
        private Dictionary<TKey, List<T>> BuildTree<T, TKey>(T[] folders, Func<T, TKey> getParentId, Func<T, bool> hasParent)
        {
            var tree = new Dictionary<TKey, List<T>>();
            if (folders == null)
                return tree;

            foreach (var folder in folders)
            {
                if (hasParent(folder))
                {
                    if (tree.TryGetValue(getParentId(folder), out var children))
                        children.Add(folder);
                    else
                        tree.Add(getParentId(folder), new List<T> { folder });
                }
            }

            return tree;
        }

        /// <summary>
        /// Visits folder and then its children depth-first, calling action only for non-root
        /// folders that satisfy predicate. Parents are handled before children, so a created
        /// parent's Guid is already in FolderIdToGuid when a child looks it up.
        /// </summary>
        private void CreateUpdateFolders(PWTrFolder folder, PackageFolderType type, Dictionary<int, List<PWTrFolder>> referencedFolders, Func<PWTrFolder, bool> predicate,
            Action<OutgoingPackageFolder, PWTrFolder> action)
        {
            if (folder.ParentId != -1 && predicate(folder))
            {
                var packageItem = new OutgoingPackageFolder
                {
                    Name = folder.Name,
                    Type = type,
                    ParentFolder = FolderIdToGuid[folder.ParentId] != Guid.Empty ? new OutgoingPackageFolder { Id = FolderIdToGuid[folder.ParentId] } : null
                };
                action(packageItem, folder);
            }

            if (!referencedFolders.TryGetValue(folder.Id, out var children))
                return;

            foreach (var child in children)
            {
                var childType = PackageFolderType.Regular;
                // A child with Id 1 is typed as the system ignored-items folder. Any folder below
                // a system folder becomes a system extra-files folder. For example, a child of
                // folder 1 is SystemExtraFiles, and so are its own children.
                if (child.Id == 1)
                {
                    //if ignored items folder
                    childType = PackageFolderType.SystemIgnoredItems;
                }
                //don't allow nested system folders
                else if (type == PackageFolderType.SystemIgnoredItems || type == PackageFolderType.SystemExtraFiles)
                    childType = PackageFolderType.SystemExtraFiles;

                CreateUpdateFolders(child, childType, referencedFolders, predicate, action);
            }
        }

        /// <summary>
        /// Builds a package item for each document matching predicate and hands it to action with
        /// the document's ItemId. Folder Guids come from FolderIdToGuid, which throws for a folder
        /// with no entry.
        /// </summary>
        private void CreateUpdateDocuments(PWTrDocument[] newDocs, Func<PWTrDocument, bool> predicate, IEnumerable<TransmittalTypes.TransmittalPWAttribute> viewColumns, Action<OutgoingPackageItem, Guid> action, Dictionary<Guid, string> documentMonikers = null)
        {
            foreach (var doc in newDocs.Where(predicate))
            {
                var attributes = CreatePackageItemAttributes(viewColumns, doc);
                var packageItem = CreatePackageItem(doc, documentMonikers, attributes.ToArray(), folderIntId => FolderIdToGuid[folderIntId]);

                action(packageItem, doc.ItemId);
            }
        }

        /// <summary>
        /// Pairs display values with view columns by position, dropping those with no template or
        /// those tied to upload time.
        /// </summary>
        private List<OutgoingPackageItemAttribute> CreatePackageItemAttributes(IEnumerable<TransmittalPWAttribute> viewColumns, PWTrDocument doc)
        {
            // The counter advances for every value, including dropped ones, so positions stay
            // aligned with the columns. ToList runs the lambda once, in order, before the method
            // returns.
            var columnIndex = 0;
            return doc.DisplayValues.Select(attr => CreateOutgoingPackageItemAttribute(viewColumns, attr, columnIndex++)).Where(attribute => null != attribute).ToList();
        }

        /// <summary>
        /// With no moniker map the item has no file. If a moniker is found for PwItemId, the file
        /// points at the moniker and carries the document's sequence number. Otherwise the stored
        /// file id, name and uri are used.
        /// </summary>
        private OutgoingPackageItem CreatePackageItem(PWTrDocument doc, Dictionary<Guid, string> documentMonikers, OutgoingPackageItemAttribute[] attributes, Func<int, Guid> getFolderGuid)
        {
            File file = null;

            if (documentMonikers != null)
            {
                if (documentMonikers.TryGetValue(doc.PwItemId, out var moniker))
                    file = new File { Name = doc.Name, Url = moniker, Revision = doc.PwSequenceNo };
                else
                {
                    file = new File
                    {
                        Id = doc.FileId,
                        Name = doc.FileName,
                        Url = doc.FileUri
                    };
                }
            }

            var packageItem = new OutgoingPackageItem
            {
                Id = doc.ItemId,
                Type = doc.DocumentType == PWTrDocType.Reference ? PackageItemType.PwDocumentReference : PackageItemType.PwDocument,
                Folder = new OutgoingPackageFolder { Id = getFolderGuid(doc.FolderId) },
                File = file,
                ExternalId = PWHelper.GetExternalDocId(doc.PwItemId),
                Attributes = attributes
            };
            return packageItem;
        }

        /// <summary>
        /// ElementAt throws when there are fewer columns than display values.
        /// </summary>
        private OutgoingPackageItemAttribute CreateOutgoingPackageItemAttribute(IEnumerable<TransmittalPWAttribute> viewColumns, PWTrDocumentAttribute attr, int columnIndex)
        {
            var column = viewColumns.ElementAt(columnIndex);

            if (column.TemplateId == Guid.Empty)
                return null;
            if (column.FileSystemAssociation == AttributeFileAsociation.UploadTime)
                return null;

            return new OutgoingPackageItemAttribute
            {
                Value = attr.Value.ToString(),
                PackageItemAttributeTemplate = new OutgoingPackageItemAttributeTemplate { Id = column.TemplateId }
            };
        }
    }
}
