/*
 * Synchronises a project's folder tree with the repository each folder is bound to, and answers
 * version and availability questions about project items. The three Populate methods walk a bound
 * folder recursively: they match existing children by repository id, refresh or create them, and
 * then prune children whose id no longer appears at the source. The private DeleteFolders and
 * DeleteItems helpers do that pruning by detaching entries from both the parent folder and the
 * project. Version methods treat an item with an empty Version as the head of a group reached
 * through GetOtherVersions, and they keep at most one other version active per head.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using DmsApi.Storage;
using PwdiProject;
using PwdiProjectPresentation.Links;
using PwdiProjectPresentation.ProjectShare;
using PwdiProjectPresentationDms.Dms;
using PwdiProjectPresentation.ConnectClient;
using SolriLia;
using ProjectPlugin.RevitServer;
using PwdiProjectPresentation.Messages;

namespace PwdiProjectPresentation.Utils
{
    public static class ProjectExtenstions
    {
        /// <summary>
        /// Detaches each item from the given folder and from the project, so no orphan is left in
        /// either collection. It returns true in every case, so callers' success checks depend only
        /// on folder results.
        /// </summary>
        private static bool DeleteItems(this Project project, ProjectFolder projectFolder, IEnumerable<ProjectItem> itemsToDelete)
        {
            const bool res = true;
            // The sequence is copied first because callers may pass the folder's own Items
            // collection, which Remove changes while the loop runs.
            foreach (var i in itemsToDelete.ToList())
            {
                projectFolder.Remove(i);
                project.Remove(i);
            }
            return res;
        }

        /// <summary>
        /// Removes folders depth-first: each folder's subfolders and items are cleared before the
        /// folder itself is detached. Returns false if any folder in the tree could not be
        /// detached, while still processing its siblings.
        /// </summary>
        private static bool DeleteFolders(this Project project, ProjectFolder parentFolder, IEnumerable<ProjectFolder> foldersToDelete)
        {
            var res = true;
            foreach (var f in foldersToDelete.ToList())
            {
                // Recursion happens before the folder is removed, so nested content is detached
                // from the project rather than dropped together with its parent.
                var deleteSubfolders = project.DeleteFolders(f, f.Folders);
                var deletedItems = project.DeleteItems(f, f.Items);
                // A folder stays in place when its subtree did not report success. The failure is
                // passed up through res instead of being thrown.
                if (deleteSubfolders && deletedItems)
                {
                    parentFolder.Remove(f);
                    project.Remove(f);
                }
                else
                {
                    res = false;
                }
            }
            return res;
        }

        /// <summary>
        /// Mirrors a DMS folder into the project folder. Subfolders and documents are matched by
        /// OdmaId against PW-mapped children only, so unmapped children added by hand are never
        /// updated or pruned here.
        /// </summary>
        public static void PopulateDmsItems(this Project project, ProjectFolder projectFolder)
        {
            var dmsFolder = projectFolder.GetFolder();
            // Add folders
            var actualFolderOdmaids = new List<string>();
            // Every OdmaId seen at the source is recorded, so that the pruning step after the loop
            // knows which mapped children are still alive.
            foreach (var subfolder in dmsFolder.Folders)
            {
                actualFolderOdmaids.Add(subfolder.OdmaId);
                // An existing child counts as the same folder only when it is PW-mapped and its
                // repository id equals the subfolder's OdmaId. The name is not compared, so
                // renames at the source keep the child.
                var fld = projectFolder.Folders.FirstOrDefault(f => f.IsPwMapped && f.MappedRepositoryFolder.RepositoryId == subfolder.OdmaId);
                if (fld != null)
                {
                    // The moniker can change when the source is moved or renamed, so it is
                    // refreshed before the subtree is walked again.
                    fld.MappedRepositoryFolder.RepositoryPath = subfolder.Moniker;
                    project.PopulateDmsItems(fld);
                }
                else
                {
                    var fn = subfolder.Name;
                    var newFld = new ProjectFolder
                    {
                        Name = fn,
                        FolderRole = projectFolder.FolderRole,
                        PopulateWithBoundContent = true,
                        ParentFolder = projectFolder,
                        MappedRepositoryFolder = new RepositoryObjectRef
                        {
                            RepositoryId = subfolder.OdmaId,
                            Repository = new Repository { RepositoryType = RepositoryType.RepDms },
                            RepositoryPath = subfolder.Moniker,
                            OriginalName = fn
                        }
                    };
                    // The new folder is filled before it is attached, so its whole subtree is
                    // built and then added to the parent in one step.
                    project.PopulateDmsItems(newFld);
                    projectFolder.Add(newFld);
                }
            }
            // Any PW-mapped subfolder whose id was not seen in the loop has disappeared from the
            // DMS. It is removed together with its contents.
            var toDelete = projectFolder.Folders.Where(f => f.IsPwMapped && !(actualFolderOdmaids.Contains(f.MappedRepositoryFolder.RepositoryId))).ToList();
            if (toDelete.Any())
            {
                project.DeleteFolders(projectFolder, toDelete);
            }
            // Add documents
            var actualDocumentOdmaids = new List<string>();
            foreach (var doc in dmsFolder.Documents)
            {
                actualDocumentOdmaids.Add(doc.OdmaId);
                // The display name comes from the provider by OdmaId, while OriginalName below
                // keeps the document's file name.
                var itemName = Provider.DocumentInfo.GetName(doc.OdmaId);
                var prItem = projectFolder.Items.FirstOrDefault(i => i.IsPwMapped && i.Document.RepositoryId == doc.OdmaId);
                if (prItem != null)
                {
                    prItem.Name = itemName;
                    prItem.Document.RepositoryPath = doc.Moniker;
                    prItem.DmsVersion = doc.Version;
                    // An already recorded original-version id is kept. It is only filled in when
                    // it is missing, so later refreshes cannot overwrite it.
                    if (string.IsNullOrEmpty(prItem.Document.ActualVersionRepositoryId))
                    {
                        prItem.Document.ActualVersionRepositoryId = doc.OriginalDocOdmaid;
                    }
                }
                else
                {
                    var newItem = new ProjectItem
                    {
                        Name = itemName,
                        ParentFolder = projectFolder,
                        Document = new RepositoryObjectRef
                        {
                            RepositoryId = doc.OdmaId,
                            Repository = new Repository { RepositoryType = RepositoryType.RepDms },
                            RepositoryPath = doc.Moniker,
                            OriginalName = doc.FileName,
                            ActualVersionRepositoryId = doc.OriginalDocOdmaid
                        },
                        DmsVersion = doc.Version
                    };
                    // New items go into both the project and the folder. DeleteItems undoes both,
                    // so the two collections stay in step.
                    project.Add(newItem);
                    projectFolder.Add(newItem);
                }
            }
            var itemsToDelete = projectFolder.Items.Where(i => i.IsPwMapped && !actualDocumentOdmaids.Contains(i.Document.RepositoryId)).ToList();
            if (itemsToDelete.Any())
            {
                project.DeleteItems(projectFolder, itemsToDelete);
            }
            // In temporary folders every version group must have one active entry. Heads whose
            // other versions are all inactive are activated. For example, with head A and versions
            // A1 and A2 both inactive, A becomes active; if A2 were active, A is left unchanged.
            if (projectFolder.FolderRole == FolderRole.Temporary)
            {
                var gatedHeads = projectFolder.Items.GetVersionsHeads().Where(h => !h.GetOtherVersions().Any(ov => ov.IsActive));
                gatedHeads.ToList().ForEach(h => h.IsActive = true);
            }
            // Sorting runs last, after folders are added and pruned, so both new and surviving
            // subfolders end up in name order.
            projectFolder.SortSubFoldersByName();
        }
        /// <summary>
        /// Mirrors a project-share folder into the project folder. It matches share-mapped children
        /// by IdString and uses the first usable source path to set this folder's own
        /// RepositoryPath.
        /// </summary>
        public static void PopulateProjectShareItems(this Project project, ProjectFolder projectFolder)
        {
            var shareFolder = projectFolder.GetShareFolder();
            if (shareFolder == null)
            {
                // With no share folder nothing is pruned either, so the existing mapped children
                // are kept as they are.
                return;
            }
            // This flag ensures that only the first child with a slash in its path sets this
            // folder's RepositoryPath. The file loop below uses it only if no subfolder did.
            bool wasPathInitialized = false;
            var actualFolderIds = new List<string>();
            foreach (var subfolder in shareFolder.Folders)
            {
                actualFolderIds.Add(subfolder.IdString);
                // The parent path is taken from a child's path by cutting at the last slash. For
                // example, "proj/docs/plans" gives LastIndexOf = 9 and Substring(0, 9) =
                // "proj/docs". A path without a slash gives -1 and is skipped.
                if (!wasPathInitialized && !string.IsNullOrEmpty(subfolder.Path) && (-1 != subfolder.Path.LastIndexOf("/", StringComparison.InvariantCulture)))
                {
                    projectFolder.MappedRepositoryFolder.RepositoryPath = subfolder.Path.Substring(0, subfolder.Path.LastIndexOf("/", StringComparison.InvariantCulture));
                    wasPathInitialized = true;
                }

                var fld = projectFolder.Folders.FirstOrDefault(f => f.IsProjectShareMapped && f.MappedRepositoryFolder.RepositoryId == subfolder.IdString);
                if (fld != null)
                {
                    fld.MappedRepositoryFolder.RepositoryPath = subfolder.Path;
                    project.PopulateProjectShareItems(fld);
                }
                else
                {
                    var fn = subfolder.Name;
                    var newFld = new ProjectFolder
                    {
                        Name = fn,
                        FolderRole = projectFolder.FolderRole,
                        PopulateWithBoundContent = true,
                        ParentFolder = projectFolder,
                        MappedRepositoryFolder = new RepositoryObjectRef
                        {
                            RepositoryId = subfolder.IdString,
                            Repository = new Repository { RepositoryType = RepositoryType.RepProjectShare },
                            RepositoryPath = subfolder.Path,
                            OriginalName = fn
                        }
                    };
                    // The parent share id is stored when the source provides one.
                    // GetBoundLocationState for items uses this id to find the containing share
                    // folder again.
                    if (subfolder.Parent != null)
                    {
                        newFld.MappedRepositoryFolder.ParentRepositoryId = subfolder.Parent.IdString;
                    }
                    project.PopulateProjectShareItems(newFld);
                    projectFolder.Add(newFld);
                }
            }
            // Only share-mapped children take part in pruning. Others are left alone even when
            // their id is missing from the source.
            var toDelete = projectFolder.Folders.Where(f => f.IsProjectShareMapped && !(actualFolderIds.Contains(f.MappedRepositoryFolder.RepositoryId))).ToList();
            if (toDelete.Any())
            {
                project.DeleteFolders(projectFolder, toDelete);
            }
            // Add documents
            var actualDocumentIds = new List<string>();
            foreach (var doc in shareFolder.Files)
            {
                actualDocumentIds.Add(doc.IdString);
                // Files get the same first-path rule, so a folder that contains only files still
                // receives a RepositoryPath.
                if (!wasPathInitialized && !string.IsNullOrEmpty(doc.Path) && (-1 != doc.Path.LastIndexOf("/", StringComparison.InvariantCulture)))
                {
                    projectFolder.MappedRepositoryFolder.RepositoryPath = doc.Path.Substring(0, doc.Path.LastIndexOf("/", StringComparison.InvariantCulture));
                    wasPathInitialized = true;
                }
                var prItem = projectFolder.Items.FirstOrDefault(i => i.IsProjectShareMapped && i.Document.RepositoryId == doc.IdString);
                if (prItem != null)
                {
                    prItem.Name = doc.Name;
                    prItem.Document.RepositoryPath = doc.Path;
                    // Refreshed share items are reactivated along with their name and path.
                    prItem.IsActive = true;
                }
                else
                {
                    var itemName = doc.Name;
                    var newItem = new ProjectItem
                    {
                        Name = itemName,
                        ParentFolder = projectFolder,
                        Document = new RepositoryObjectRef
                        {
                            RepositoryId = doc.IdString,
                            Repository = new Repository { RepositoryType = RepositoryType.RepProjectShare },
                            RepositoryPath = doc.Path,
                            OriginalName = itemName
                        },
                        IsActive = true,
                    };
                    if (doc.Parent != null)
                    {
                        newItem.Document.ParentRepositoryId = doc.Parent.IdString;
                    }
                    project.Add(newItem);
                    projectFolder.Add(newItem);
                }
            }
            // Share-mapped items whose id was not listed among the source files are detached from
            // the folder and the project.
            var itemsToDelete = projectFolder.Items.Where(i => i.IsProjectShareMapped && !actualDocumentIds.Contains(i.Document.RepositoryId)).ToList();
            if (itemsToDelete.Any())
            {
                project.DeleteItems(projectFolder, itemsToDelete);
            }
            projectFolder.SortSubFoldersByName();
        }
        /// <summary>
        /// Mirrors a local directory. Children are keyed by the network form of each path, so a
        /// file reached through a mapped drive letter matches the same entry stored as a network
        /// path.
        /// </summary>
        public static void PopulateLocalItems(this Project project, ProjectFolder projectFolder)
        {
            var localFolderPath = projectFolder.GetLocalFolder();
            // Add folders
            var actualFolderIds = new List<string>();
            // When the directory is missing the id lists stay empty. The pruning steps then remove
            // every child that has a mapping.
            if (Directory.Exists(localFolderPath))
            {
                var localSubfolders = Directory.GetDirectories(localFolderPath);
                foreach (var subfolderPath in localSubfolders)
                {
                    var networkFolderPath = DmsExtenstions.GetNetworkPathFromMappedDrivePath(subfolderPath);
                    actualFolderIds.Add(networkFolderPath);
                    // Matching only requires a non-null mapping. Unlike the DMS and share
                    // variants, it does not check the repository type.
                    var fld = projectFolder.Folders.FirstOrDefault(f => (null != f.MappedRepositoryFolder) && f.MappedRepositoryFolder.RepositoryId == networkFolderPath);
                    if (fld != null)
                    {
                        // An existing folder is refreshed by recursion alone, because its id and
                        // path are the network path and cannot change while the path stays the
                        // same.
                        project.PopulateLocalItems(fld);
                    }
                    else
                    {
                        var folderName = Path.GetFileName(subfolderPath);
                        var newFld = new ProjectFolder
                        {
                            Name = folderName,
                            FolderRole = projectFolder.FolderRole,
                            PopulateWithBoundContent = true,
                            ParentFolder = projectFolder,
                            MappedRepositoryFolder = new RepositoryObjectRef
                            {
                                RepositoryId = networkFolderPath,
                                Repository = new Repository { RepositoryType = RepositoryType.RepNetwork },
                                RepositoryPath = networkFolderPath,
                                OriginalName = folderName
                            }
                        };
                        project.PopulateLocalItems(newFld);
                        projectFolder.Add(newFld);
                    }
                }
            }
            // Every mapped child not found on disk is removed, whatever repository type it uses,
            // because the test only checks that the mapping is set.
            var toDelete = projectFolder.Folders.Where(f => (null != f.MappedRepositoryFolder) && !(actualFolderIds.Contains(f.MappedRepositoryFolder.RepositoryId))).ToList();
            if (toDelete.Any())
            {
                project.DeleteFolders(projectFolder, toDelete);
            }
            // Add documents
            var actualDocumentIds = new List<string>();
            if (Directory.Exists(localFolderPath))
            {
                var localDocuments = Directory.GetFiles(localFolderPath);
                foreach (var docPath in localDocuments)
                {
                    var networkFilePath = DmsExtenstions.GetNetworkPathFromMappedDrivePath(docPath);
                    actualDocumentIds.Add(networkFilePath);
                    var fileName = Path.GetFileName(docPath);
                    // Items are matched by the network file path stored as RepositoryId.
                    var prItem = projectFolder.Items.FirstOrDefault(i => (null != i.Document) && i.Document.RepositoryId == networkFilePath);
                    if (prItem != null)
                    {
                        // Only the name is refreshed, since the id already encodes the full path.
                        prItem.Name = fileName;
                    }
                    else
                    {
                        var newItem = new ProjectItem
                        {
                            Name = fileName,
                            ParentFolder = projectFolder,
                            Document = new RepositoryObjectRef
                            {
                                RepositoryId = networkFilePath,
                                Repository = new Repository { RepositoryType = RepositoryType.RepNetwork },
                                RepositoryPath = networkFilePath,
                                OriginalName = fileName
                            },
                            IsActive = true,
                        };
                        project.Add(newItem);
                        projectFolder.Add(newItem);
                    }
                }
            }
            // Items with a document whose path no longer lists under the directory are detached.
            var itemsToDelete = projectFolder.Items.Where(i => (null != i.Document) && !actualDocumentIds.Contains(i.Document.RepositoryId)).ToList();
            if (itemsToDelete.Any())
            {
                project.DeleteItems(projectFolder, itemsToDelete);
            }
            projectFolder.SortSubFoldersByName();
        }
        /// <summary>
        /// Collects the items in Intended folders that have an attachment pointing to any of the
        /// given items. Null items and items without a document are skipped. Every given item scans
        /// ItemsFlat once, so the cost grows with both list sizes.
        /// </summary>
        public static List<ProjectItem> GetMasterProjects(this Project project, List<ProjectItem> items)
        {
            var masterItems = new List<ProjectItem>();
            foreach (var item in items.Where(itm => (null != itm) && (null != itm.Document)))
            {
                var itemsInIntendedFolder = project.ItemsFlat.Where(itm => (null != itm.ParentFolder)
                    && (itm.ParentFolder.FolderRole == FolderRole.Intended)
                    && (null != itm.Attachments)
                    && (itm.Attachments.Any(at => (null != at.ProjectItem) && (at.ProjectItem.Id == item.Id))));
                masterItems.AddRange(itemsInIntendedFolder);
            }
            // An item that references several inputs is collected once for each of them. Distinct
            // leaves one entry per master.
            return masterItems.Distinct().ToList();
        }
        /// <summary>
        /// Adds one attribute source per optional PW-mapped folder that the provider reports as a
        /// project. It then adds a fallback source for the project's connect project if no folder
        /// already matched it.
        /// </summary>
        public static void CreateProjectAttributeSources(this Project project)
        {
            var optionalFoldes = project.Folders.Where(f => (f.FolderRole == FolderRole.Optionals) && f.IsPwMapped && Provider.Folder.IsProject(f.MappedRepositoryFolder.RepositoryId));
            var connectedProjectAssigned = false;
            foreach (var fld in optionalFoldes)
            {
                var newSource = new ProjectAttributesSource
                {
                    Id = Guid.NewGuid(),
                    Name = fld.Name,
                    WorkArea = fld.MappedRepositoryFolder
                };
                // Guid.Empty means the folder has no connected project. In that case the source is
                // added without connect ids.
                var optionalConnectedProjectId = Provider.Folder.GetConnectedProject(fld.MappedRepositoryFolder.RepositoryId);
                if (optionalConnectedProjectId != Guid.Empty)
                {
                    newSource.ConnectedProjectId = optionalConnectedProjectId.ToString();
                    // A folder whose connected project matches the project's own connect id takes
                    // the project's name and sets the flag that suppresses the fallback source.
                    if (newSource.ConnectedProjectId == project.ConnectProjectId)
                    {
                        newSource.ConnectedProjectName = project.ConnectProjectName;
                        connectedProjectAssigned = true;
                    }
                }
                project.Add(newSource);
            }
            // The fallback source has no WorkArea. It is created only when the project has a
            // connect id and no optional folder claimed it.
            if (!connectedProjectAssigned && !string.IsNullOrEmpty(project.ConnectProjectId))
            {
                var newSource = new ProjectAttributesSource
                {
                    Id = Guid.NewGuid(),
                    Name = project.ConnectProjectName,
                    ConnectedProjectName = project.ConnectProjectName,
                    ConnectedProjectId = project.ConnectProjectId
                };
                project.Add(newSource);
            }
        }
        /// <summary>
        /// Lists the Intended-folder attachments that point to any version in this item's group,
        /// meaning the attachments a switch to this item would affect. An item that is already
        /// active affects nothing.
        /// </summary>
        public static IEnumerable<Attachment> GetAttachmentsAffectedByVersionSwitchTo(this ProjectItem pi)
        {
            if (pi.IsActive)
            {
                return new List<Attachment>();
            }
            var allVersions = pi.GetAllVersions();
            if (!allVersions.Any())
            {
                return new List<Attachment>();
            }
            // Ids of the whole group, including this item, so attachments pointing at the head or
            // at any sibling version all count.
            var referenceItemIds = allVersions.Select(v => v.Id);
            // Distinct merges an attachment object that would otherwise appear more than once.
            var attachmentsIn = pi.ParentFolder.Project.ItemsFlat.Where(itm => itm.ParentFolder != null && itm.ParentFolder.FolderRole == FolderRole.Intended)
                .Select(itm => itm.Attachments.Where(att => att.ProjectItem != null && referenceItemIds.Contains(att.ProjectItem.Id)))
                .SelectMany(a => a)
                .Distinct();
            return attachmentsIn.ToList();
        }
        /// <summary>
        /// In every temporary folder, calls SetAsActiveVersion for each head that has no other
        /// versions. It also does so for heads that do have other versions, unless project settings
        /// apply and UseMostRecentLinks is false; in that case heads that already have an active
        /// other version are skipped.
        /// </summary>
        public static IEnumerable<Attachment> SwitchToActiveVersions(this ProjectDocument projectDocument, ProjectFolder folder = null, bool ignoreProjectSettings = false)
        {
            var devices = new List<Attachment>();
            var tmpFolders = projectDocument.Project.Folders.Where(f => f.FolderRole == FolderRole.Temporary);
            foreach (var tmpFolder in tmpFolders)
            {
                // Heads are the items with an empty Version. Each one is mapped to its other
                // versions, so they are computed once per folder.
                var headsWithOtherVersions = tmpFolder.Items.Where(itm => string.IsNullOrEmpty(itm.Version))
                    .ToDictionary(r => r, r => r.GetOtherVersions());
                // Selects heads whose other-version list is empty, meaning heads that stand alone.
                var gatedItemsWithOtherVersions = headsWithOtherVersions.Where(pair => (0 == pair.Value.Count));
                var itemsToReplace = headsWithOtherVersions.Where(pair => pair.Value.Any());
                // With settings in force and most-recent links off, a chosen older version that is
                // active is kept rather than replaced by the head.
                if (!ignoreProjectSettings && !projectDocument.Project.UseMostRecentLinks)
                {
                    itemsToReplace = itemsToReplace.Where(p => !p.Value.Any(pi => pi.IsActive));
                }
                // The two groups are merged into one list. Both the Count and the Any branch are
                // evaluated against the same dictionary.
                var tmpItemsToReplace = gatedItemsWithOtherVersions.ToList();
                tmpItemsToReplace.AddRange(itemsToReplace);
                foreach (var item in tmpItemsToReplace)
                {
                    projectDocument.SetAsActiveVersion(item.Key, false);
                }
            }
            return devices;
        }
        /// <summary>
        /// Returns this item together with its other versions, ordered by DmsVersion from newest to
        /// oldest. For example, values 2, 5 and 3 come out as 5, 3, 2.
        /// </summary>
        public static List<ProjectItem> GetAllVersions(this ProjectItem pi)
        {
            var res = pi.GetOtherVersions();
            res.Add(pi);
            return res.OrderByDescending(itm => itm.DmsVersion).ToList();
        }
        /// <summary>
        /// Expands each item to its full version group and removes duplicates, so several members
        /// of one group yield that group's head only once. It then keeps only the entries with an
        /// empty Version.
        /// </summary>
        public static IEnumerable<ProjectItem> GetVersionsHeads(this IEnumerable<ProjectItem> pis)
        {
            return pis.Select(pi => pi.GetAllVersions()).SelectMany(a => a).Distinct().Where(pi => string.IsNullOrEmpty(pi.Version));
        }
        /// <summary>
        /// Lists each head in name order, each one followed directly by its other versions.
        /// </summary>
        public static IEnumerable<ProjectItem> GetGroupedByVersionItems(this ProjectFolder pf)
        {
            var res = new List<ProjectItem>();
            foreach (var h in pf.Items.GetVersionsHeads().OrderBy(h => h.Name))
            {
                res.Add(h);
                res.AddRange(h.GetOtherVersions());
            }
            return res;
        }
        /// <summary>
        /// For each head in name order, returns the active other version if there is one and the
        /// head otherwise, so every group contributes exactly one item.
        /// </summary>
        public static IEnumerable<ProjectItem> GetActiveVersionItems(this ProjectFolder pf)
        {
            var res = new List<ProjectItem>();
            foreach (var h in pf.Items.GetVersionsHeads().OrderBy(h => h.Name))
            {
                var activeVersion = h.GetOtherVersions().FirstOrDefault(it => it.IsActive);
                if (activeVersion != null)
                {
                    res.Add(activeVersion);
                }
                else
                {
                    res.Add(h);
                }
            }
            return res;
        }
        /// <summary>
        /// Repoints the attachment to the version with id toActivate and makes that version the
        /// only active one among the other versions. Returns false when the attachment has no item
        /// or no such version exists.
        /// </summary>
        public static bool SwitchToActiveVersion(this Attachment att, Guid toActivate)
        {
            if (att.ProjectItem == null)
            {
                return false;
            }
            var activeVersion = att.ProjectItem.GetOtherVersions().FirstOrDefault(it => it.IsActive);
            if (activeVersion != null)
            {
                // The target is already active. The attachment is moved to it and the item it
                // pointed to before is deactivated, unless it already points at that version.
                if (activeVersion.Id == toActivate)
                {
                    if (att.ProjectItem != activeVersion)
                    {
                        att.ProjectItem.IsActive = false;
                        att.ProjectItem = activeVersion;
                    }
                    return true;
                }
                // Any other active version is switched off first, so at most one stays active
                // after the target is turned on.
                activeVersion.IsActive = false;
            }
            // The target is looked up among the other versions of the current item. An id that
            // belongs to a different group returns false, after the previous active version has
            // already been cleared.
            var pi = att.ProjectItem.GetOtherVersions().FirstOrDefault(it => it.Id == toActivate);
            if (pi == null)
            {
                return false;
            }
            pi.IsActive = true;
            att.ProjectItem = pi;
            return true;
        }
        /// <summary>
        /// A repository id is allowed only if no other item in the same folder uses it. When the
        /// folder is an Intended folder, the id must also be unique across all Intended folders.
        /// Items without a parent folder are always allowed.
        /// </summary>
        public static bool CanSetRepositoryId(this ProjectItem item, string repositoryId)
        {
            if (item.ParentFolder == null)
            {
                return true;
            }
            // 1. Check in item parent folder
            if (item.ParentFolder.Items.Any(itm => itm.Document != null && itm.Document.RepositoryId == repositoryId && itm.Id != item.Id))
            {
                return false;
            }
            // 2. Check uniqueness in intended folders
            if (item.ParentFolder.FolderRole == FolderRole.Intended)
            {
                // For example, setting id "X" on an item in Intended folder F1 fails if F2, which
                // is also Intended, has a different item with id "X". It succeeds if that item
                // lives in an Optionals folder.
                var iftxDoc =
                    item.ParentFolder.Project.Folders.Where(f => f.FolderRole == FolderRole.Intended)
                        .Any(f => f.Items.Any(itm => itm.Document != null && itm.Document.RepositoryId == repositoryId && itm.Id != item.Id));
                if (iftxDoc)
                {
                    return false;
                }
            }
            return true;
        }
        /// <summary>
        /// Classifies a folder's binding. A missing mapping or id gives NotSet. Network, DMS and
        /// project-share bindings are checked against their source. Any other repository type gives
        /// Unknown.
        /// </summary>
        public static BoundLocationState GetBoundLocationState(this ProjectFolder projectFolder)
        {
            if (projectFolder.MappedRepositoryFolder == null)
            {
                return BoundLocationState.NotSet;
            }
            if (string.IsNullOrEmpty(projectFolder.MappedRepositoryFolder.RepositoryId))
            {
                return BoundLocationState.NotSet;
            }
            if (projectFolder.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.RepNetwork)
            {
                // For network folders the RepositoryId is the directory path itself, so its
                // existence decides availability.
                if (!Directory.Exists(projectFolder.MappedRepositoryFolder.RepositoryId))
                {
                    return BoundLocationState.NotAvailable;
                }
                return BoundLocationState.Available;
            }
            if (projectFolder.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.RepDms)
            {
                // A DMS folder counts as available when the provider can still return a moniker
                // for its id.
                if (string.IsNullOrEmpty(Provider.Folder.GetMoniker(projectFolder.MappedRepositoryFolder.RepositoryId)))
                {
                    return BoundLocationState.NotAvailable;
                }
                return BoundLocationState.Available;
            }
            if (projectFolder.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.RepProjectShare)
            {
                // A share folder must both be found and report Exist to count as available.
                var prShrFolder = projectFolder.GetShareFolder();
                if (prShrFolder == null)
                {
                    return BoundLocationState.NotAvailable;
                }
                if (!prShrFolder.Exist)
                {
                    return BoundLocationState.NotAvailable;
                }
                return BoundLocationState.Available;
            }
            return BoundLocationState.Unknown;
        }
        /// <summary>
        /// Classifies an item's binding in the same way as for folders. It adds Revit Server
        /// models, for which any failure or an unknown model gives Unknown rather than
        /// NotAvailable.
        /// </summary>
        public static BoundLocationState GetBoundLocationState(this ProjectItem projectItem)
        {
            if (projectItem.Document == null)
            {
                return BoundLocationState.NotSet;
            }
            if (string.IsNullOrEmpty(projectItem.Document.RepositoryId))
            {
                return BoundLocationState.NotSet;
            }
            if (projectItem.Document.Repository.RepositoryType == RepositoryType.RepNetwork)
            {
                if (!File.Exists(projectItem.Document.RepositoryId))
                {
                    return BoundLocationState.NotAvailable;
                }
                return BoundLocationState.Available;
            }
            if (projectItem.Document.Repository.RepositoryType == RepositoryType.RepDms)
            {
                if (string.IsNullOrEmpty(Provider.DocumentInfo.GetMoniker(projectItem.Document.RepositoryId)))
                {
                    return BoundLocationState.NotAvailable;
                }
                return BoundLocationState.Available;
            }
            if (projectItem.Document.Repository.RepositoryType == RepositoryType.RepProjectShare)
            {
                // The item's share folder is looked up by the project's connect id and the stored
                // parent share id. The file is then looked up by its own id inside that folder.
                var pr = ConnectClient.ConnectClient.Instance.GetParticularProjectFolder(projectItem.ParentFolder.Project.ConnectProjectId, projectItem.Document.ParentRepositoryId);
                if (pr == null)
                {
                    return BoundLocationState.NotAvailable;
                }
                var f = pr.Files.FirstOrDefault(fl => fl.IdString == projectItem.Document.RepositoryId);
                if (f == null)
                {
                    return BoundLocationState.NotAvailable;
                }
                if (!f.Exist)
                {
                    return BoundLocationState.NotAvailable;
                }
                return BoundLocationState.Available;
            }
            if (projectItem.Document.Repository.RepositoryType == RepositoryType.RepRevitServer)
            {
                try
                {
                    // The provider is created for the running Revit year. Exceptions from creation
                    // or lookup are caught, and control falls through to Unknown.
                    var provider = new RevitServerProvider(AppUtils.GetRevitVersionYear());
                    if (provider.IsValid)
                    {
                        if (provider.GetModelInfo(projectItem.Document.RepositoryId) != null)
                        {
                            return BoundLocationState.Available;
                        }
                    }
                }
                catch (Exception)
                {
                }
            }
            return BoundLocationState.Unknown;
        }

        /// <summary>
        /// Checks a Revit Server model with an explicitly given Revit version. Unlike
        /// GetBoundLocationState, every negative outcome, including exceptions, yields
        /// NotAvailable. It throws for items stored anywhere else.
        /// </summary>
        public static BoundLocationState GetBoundRevitLocationState(this ProjectItem projectItem, string revitVer)
        {
            if (projectItem.Document.Repository.RepositoryType != RepositoryType.RepRevitServer)
                throw new NotSupportedException("Item is not located on Revit Server");

            try
            {
                var provider = new RevitServerProvider(revitVer);
                if (provider.IsValid)
                {
                    if (provider.GetModelInfo(projectItem.Document.RepositoryId) != null)
                    {
                        return BoundLocationState.Available;
                    }
                }
            }
            catch (Exception)
            {
            }
            return BoundLocationState.NotAvailable;
        }

        /// <summary>
        /// Wraps the single item in a list so that both overloads share one prompt-and-save flow.
        /// </summary>
        public static bool CanSwitchVersion(this ProjectItem projectItem, ILinkService linkReloader)
        {
            return new List<ProjectItem>{projectItem}.CanSwitchVersion(linkReloader);
        }

        /// <summary>
        /// Returns true when no master has unsaved links to the items. Otherwise it asks the user,
        /// tries to save those masters and reports any that still fail. A No answer or a failed
        /// save returns false.
        /// </summary>
        public static bool CanSwitchVersion(this List<ProjectItem> projectItems, ILinkService linkReloader)
        {
            var mastersWithNotSavedLinksTo = linkReloader.GetMastersWithNotSaveLinksTo(projectItems);
            if (!mastersWithNotSavedLinksTo.Any())
            {
                return true;
            }
            // The names are joined with "\n\r". For example, ["A", "B"] gives "A\n\rB". Aggregate
            // needs at least one element, and the Any check above ensures there is one.
            var masterNames = mastersWithNotSavedLinksTo.Select(m => m.Name).Aggregate((a, b) => a + "\n\r" + b);
            if (Ump.Provider.MsgBox(string.Format(LocalizedStrings.NotSavedLinksVersionSwitchQuestion, masterNames), LocalizedStrings.Error, MessageBoxButton.YesNo, MessageBoxImage.Question) ==
                MessageBoxResult.No)
            {
                return false;
            }
            // The result of the save replaces the list, so only masters that are still unsaved are
            // reported in the error below.
            mastersWithNotSavedLinksTo = linkReloader.SaveMastersWithLinksTo(projectItems);
            if (!mastersWithNotSavedLinksTo.Any())
            {
                return true;
            }
            masterNames = mastersWithNotSavedLinksTo.Select(m => m.Name).Aggregate((a, b) => a + "\n\r" + b);
            Ump.Provider.MsgBox(string.Format(LocalizedStrings.NotSavedLinksVersionSwitchError, masterNames), LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Hand);
            return false;
        }
    }
}
