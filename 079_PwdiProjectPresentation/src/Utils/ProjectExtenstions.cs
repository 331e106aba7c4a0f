/*
 * Keeps a project's folder and item tree in step with what is found in three kinds of bound
 * storage: the PW repository reached through the Dms provider, a project share reached through the
 * connect client, and local or network directories. It also answers questions about versions,
 * links and bound locations. The three Populate methods share one pattern: walk the physical
 * subfolders and files, match each to a mapped project folder or item by repository id, refresh or
 * create it, recurse into subfolders, then remove mapped entries whose ids were not seen and sort
 * the subfolders. The version helpers treat an item with an empty Version as a version head and
 * build on GetOtherVersions.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using PwdiProject;
using PwdiProjectPresentation.ConnectClient;
using PwdiProjectPresentation.Links;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentationDms;
using ProjectPlugin.RevitServer;

namespace PwdiProjectPresentation.Utils
{
    /// <summary>
    /// Provides set of useful extenstions methods for project 
    /// </summary>
    public static class ProjectExtenstions
    {
        #region DMS methods

        /// <summary>
        /// Detaches each item from both the folder and the project, so that neither keeps a
        /// reference to it. The result is the initial true; DeleteFolders combines it with the
        /// subfolder result to decide whether a folder itself may go.
        /// </summary>
        private static bool DeleteItems(this Project project, ProjectFolder projectFolder, IEnumerable<ProjectItem> itemsToDelete)
        {
            var deleted = true;
            // The input is copied with ToList first, because callers may pass the folder's own
            // Items collection, which Remove may change during the loop.
            foreach (var itmToDel in itemsToDelete.ToList())
            {
                projectFolder.Remove(itmToDel);
                project.Remove(itmToDel);
            }
            return deleted;
        }

        /// <summary>
        /// Removes folders depth first: all nested subfolders and items of a folder are removed
        /// before the folder is taken out of its parent and the project. A folder whose contents
        /// report failure is kept, and the method then returns false.
        /// </summary>
        private static bool DeleteFolders(this Project project, ProjectFolder parentFolder, IEnumerable<ProjectFolder> foldersToDelete)
        {
            var deleted = true;
            // ToList takes a snapshot, since the recursive call passes folderToDelete.Folders,
            // which is the collection that parentFolder.Remove changes one level down.
            foreach (var folderToDelete in foldersToDelete.ToList())
            {
                var deletedSubFolders = DeleteFolders(project, folderToDelete, folderToDelete.Folders);
                var deletedItems = DeleteItems(project, folderToDelete, folderToDelete.Items);
                if (deletedSubFolders && deletedItems)
                {
                    parentFolder.Remove(folderToDelete);
                    project.Remove(folderToDelete);
                }
                else
                {
                    deleted = false;
                }
            }

            return deleted;
        }

        /// <summary>
        /// Mirrors the PW folder bound to projectFolder into the project tree, recursing through
        /// every subfolder level. Entries are matched by OdmaId against RepositoryId and only on
        /// IsPwMapped entries, so unmapped folders and items in the same folder are never touched.
        /// For example, physical subfolders with ids 1 and 2 against mapped project folders with
        /// ids 1 and 3 refresh 1, create 2 and delete 3.
        /// </summary>
        public static void PopulateDmsItems(this Project project, ProjectFolder projectFolder)
        {
            // The physical folder is resolved from the project folder's own mapping. Because of
            // this, a newly built subfolder can be populated before it is attached to its parent.
            var physicalFolder = projectFolder.GetFolder();

            #region Populate folders

            // Collects every OdmaId seen on the physical side, which is what the deletion pass
            // afterwards compares against.
            var actualFolderOdmaids = new List<string>();
            foreach (var subfolder in physicalFolder.Folders)
            {
                actualFolderOdmaids.Add(subfolder.OdmaId);

                // An existing mapped folder only gets its RepositoryPath refreshed from the
                // moniker. Its Name is left as the user may have set it.
                var projectSubFolder = projectFolder.Folders.FirstOrDefault(f => f.IsPwMapped && f.MappedRepositoryFolder.RepositoryId == subfolder.OdmaId);
                if (projectSubFolder != null)
                {
                    projectSubFolder.MappedRepositoryFolder.RepositoryPath = subfolder.Moniker;
                    PopulateDmsItems(project, projectSubFolder);
                }
                else
                {
                    var folderName = subfolder.Name;
                    // A new subfolder inherits the parent's FolderRole. OriginalName records the
                    // repository name at the time of creation.
                    var newProjectSubFolder = new ProjectFolder
                    {
                        Name = folderName,
                        FolderRole = projectFolder.FolderRole,
                        PopulateWithBoundContent = true,
                        ParentFolder = projectFolder,
                        MappedRepositoryFolder = new RepositoryObjectRef
                        {
                            RepositoryId = subfolder.OdmaId,
                            Repository = new Repository { RepositoryType = RepositoryType.PW },
                            RepositoryPath = subfolder.Moniker,
                            OriginalName = folderName
                        }
                    };
                    // The new folder is filled before it is added, so it enters its parent already
                    // complete. Only the folder is told about it, not the project, whereas new
                    // items below are added to both.
                    PopulateDmsItems(project, newProjectSubFolder);
                    projectFolder.Add(newProjectSubFolder);
                }
            }

            //remove deleted folder
            var toDeleteFolders = projectFolder.Folders.Where(f => f.IsPwMapped && !actualFolderOdmaids.Contains(f.MappedRepositoryFolder.RepositoryId)).ToList();

            if (toDeleteFolders.Any())
                DeleteFolders(project, projectFolder, toDeleteFolders);

            #endregion

            #region Populate items

            // Items follow the same match, refresh or create, then delete cycle as folders, keyed
            // on the document OdmaId.
            var actualDocumentOdmaids = new List<string>();
            foreach (var doc in physicalFolder.Documents)
            {
                actualDocumentOdmaids.Add(doc.OdmaId);

                // The display name comes from the provider's DocumentInfo rather than from
                // doc.FileName, which is only kept as OriginalName for new items.
                var docName = PwdiProjectPresentationDms.Dms.Provider.DocumentInfo.GetName(doc.OdmaId);

                var projectItem = projectFolder.Items.FirstOrDefault(i => i.IsPwMapped && i.Document.RepositoryId == doc.OdmaId);
                if (projectItem != null)
                {
                    projectItem.Name = docName;
                    projectItem.Document.RepositoryPath = doc.Moniker;
                    projectItem.DmsVersion = doc.Version;
                    // ActualVersionRepositoryId is written only while it is empty, so a value that
                    // is already stored survives later refreshes.
                    if (string.IsNullOrEmpty(projectItem.Document.ActualVersionRepositoryId))
                        projectItem.Document.ActualVersionRepositoryId = doc.OriginalDocOdmaid;
                    // The sequence is recomputed after DmsVersion and the ids are set, because
                    // GetItemVersionSeq receives the updated item.
                    projectItem.DmsVersionSeq = ProjectHelper.GetItemVersionSeq(projectItem, doc);
                }
                else
                {
                    var newProjectItem = new ProjectItem
                    {
                        Name = docName,
                        ParentFolder = projectFolder,
                        Document = new RepositoryObjectRef
                        {
                            RepositoryId = doc.OdmaId,
                            Repository = new Repository { RepositoryType = RepositoryType.PW },
                            RepositoryPath = doc.Moniker,
                            OriginalName = doc.FileName,
                            ActualVersionRepositoryId = doc.OriginalDocOdmaid
                        },
                        DmsVersion = doc.Version
                    };
                    newProjectItem.DmsVersionSeq = ProjectHelper.GetItemVersionSeq(newProjectItem, doc);
                    // New items are registered with the project and with the folder, and
                    // DeleteItems undoes both.
                    project.Add(newProjectItem);
                    projectFolder.Add(newProjectItem);
                }

            }

            // Anything mapped to PW in this folder whose OdmaId was not listed by the repository
            // in this pass is removed, together with its project registration.
            var notFoundInDmsItems = projectFolder.Items.Where(i => i.IsPwMapped && !actualDocumentOdmaids.Contains(i.Document.RepositoryId)).ToList();

            if (notFoundInDmsItems.Any())
                DeleteItems(project, projectFolder, notFoundInDmsItems);

            #endregion

            // Only in DmsIncoming folders, every version head that has no other version marked
            // active is made active, so each document group ends up with an active member.
            if (projectFolder.FolderRole == FolderRole.DmsIncoming)
            {
                projectFolder.Items.GetVersionsHeads() // switch all heads without active version to active
                    .Where(h => !h.GetOtherVersions().Any(ov => ov.IsActive)).ToList().ForEach(h => h.IsActive = true);
            }

            // Sorting runs last, after additions and removals, so new folders do not stay at the
            // end of the list.
            projectFolder.SortSubFoldersByName();
        }

        #endregion DMS methods

        #region Project share

        /// <summary>
        /// Mirrors a project share folder into the project tree, keyed on IdString and touching
        /// only IsProjectShareMapped entries. Unlike the PW variant, existing items are marked
        /// active again and new entries record their parent's id.
        /// </summary>
        public static void PopulateProjectShareItems(this Project project, ProjectFolder projectFolder)
        {
            var physicalFolder = projectFolder.GetShareFolder();

            // When the share folder cannot be resolved, nothing is changed, not even deletions, so
            // an unreachable share does not empty the project folder.
            if (physicalFolder == null)
                return;

            // The folder's own RepositoryPath is derived from its first child that has a slash in
            // its path, and this flag stops later children from overwriting it.
            var isFolderRepositoryPathPopulated = false;

            #region Populate folders

            var actualFolderIds = new List<string>();
            foreach (var subfolder in physicalFolder.Folders)
            {
                actualFolderIds.Add(subfolder.IdString);

                // Folders are checked before files, so a subfolder path wins. With no children at
                // all, the existing path stays.
                if (!isFolderRepositoryPathPopulated && !string.IsNullOrEmpty(subfolder.Path) && subfolder.Path.LastIndexOf("/", StringComparison.InvariantCulture) != -1)
                {
                    // Everything before the last slash is kept; for example "/Root/Docs/Spec"
                    // gives "/Root/Docs".
                    projectFolder.MappedRepositoryFolder.RepositoryPath = subfolder.Path.Substring(0, subfolder.Path.LastIndexOf("/", StringComparison.InvariantCulture));
                    isFolderRepositoryPathPopulated = true;
                }

                // Existing share folders have only their path refreshed; their ParentRepositoryId
                // is not rewritten here.
                var projectSubFolder = projectFolder.Folders.FirstOrDefault(f => f.IsProjectShareMapped && f.MappedRepositoryFolder.RepositoryId == subfolder.IdString);
                if (projectSubFolder != null)
                {
                    projectSubFolder.MappedRepositoryFolder.RepositoryPath = subfolder.Path;
                    PopulateProjectShareItems(project, projectSubFolder);
                }
                else
                {
                    var folderName = subfolder.Name;
                    var newProjectSubFolder = new ProjectFolder
                    {
                        Name = folderName,
                        FolderRole = projectFolder.FolderRole,
                        PopulateWithBoundContent = true,
                        ParentFolder = projectFolder,
                        MappedRepositoryFolder = new RepositoryObjectRef
                        {
                            RepositoryId = subfolder.IdString,
                            Repository = new Repository { RepositoryType = RepositoryType.ProjectShare },
                            RepositoryPath = subfolder.Path,
                            OriginalName = folderName
                        }
                    };

                    // ParentRepositoryId is stored only when the share reports a parent.
                    // GetBoundLocationState for items needs the parent's id to look the file up
                    // again.
                    if (subfolder.Parent != null)
                    {
                        newProjectSubFolder.MappedRepositoryFolder.ParentRepositoryId = subfolder.Parent.IdString;
                    }
                    
                    PopulateProjectShareItems(project, newProjectSubFolder);
                    projectFolder.Add(newProjectSubFolder);
                }
            }

            //remove deleted folder
            var toDeleteFolders = projectFolder.Folders.Where(f => f.IsProjectShareMapped && !actualFolderIds.Contains(f.MappedRepositoryFolder.RepositoryId)).ToList();

            // Only share-mapped subfolders whose ids were not returned by the share are deleted.
            if (toDeleteFolders.Any())
                DeleteFolders(project, projectFolder, toDeleteFolders);

            #endregion

            #region Populate items

            var actualDocumentIds = new List<string>();
            foreach (var doc in physicalFolder.Files)
            {
                actualDocumentIds.Add(doc.IdString);

                // Reached only when no subfolder path supplied the folder path, for example in a
                // folder that holds only files.
                if (!isFolderRepositoryPathPopulated && !string.IsNullOrEmpty(doc.Path) && doc.Path.LastIndexOf("/", StringComparison.InvariantCulture) != -1)
                {
                    projectFolder.MappedRepositoryFolder.RepositoryPath = doc.Path.Substring(0, doc.Path.LastIndexOf("/", StringComparison.InvariantCulture));
                    isFolderRepositoryPathPopulated = true;
                }

                var projectItem = projectFolder.Items.FirstOrDefault(i => i.IsProjectShareMapped && i.Document.RepositoryId == doc.IdString);
                if (projectItem != null)
                {
                    projectItem.Name = doc.Name;
                    projectItem.Document.RepositoryPath = doc.Path;
                    // Every item still present on the share is set active again, whatever its
                    // previous state.
                    projectItem.IsActive = true;
                }
                else
                {
                    var docName = doc.Name;
                    var newProjectItem = new ProjectItem
                    {
                        Name = docName,
                        ParentFolder = projectFolder,
                        Document = new RepositoryObjectRef
                        {
                            RepositoryId = doc.IdString,
                            Repository = new Repository
                            {
                                RepositoryType = RepositoryType.ProjectShare
                            },
                            RepositoryPath = doc.Path,
                            OriginalName = docName
                        },
                        IsActive = true
                    };

                    // As with folders, the parent id is what lets the item's bound state be
                    // checked later through the connect client.
                    if (doc.Parent != null)
                    {
                        newProjectItem.Document.ParentRepositoryId = doc.Parent.IdString;
                    }

                    project.Add(newProjectItem);
                    projectFolder.Add(newProjectItem);
                }

            }

            // Removes share-mapped items whose ids are no longer listed by the share.
            var notFoundInDmsItems = projectFolder.Items.Where(i => i.IsProjectShareMapped && !actualDocumentIds.Contains(i.Document.RepositoryId)).ToList();

            if (notFoundInDmsItems.Any())
                DeleteItems(project, projectFolder, notFoundInDmsItems);

            #endregion

            // Subfolders are sorted by name once the tree for this level is final.
            projectFolder.SortSubFoldersByName();
        }

        #endregion Project share

        #region Local folders

        /// <summary>
        /// Mirrors a file system directory into the project. Ids and paths are stored in the form
        /// returned by GetNetworkPathFromMappedDrivePath, and comparisons are exact and case
        /// sensitive. Unlike the other two variants, the filters here take any folder with a
        /// mapping and any item with a Document, whatever its repository type.
        /// </summary>
        public static void PopulateLocalItems(this Project project, ProjectFolder projectFolder)
        {
            // If this path does not exist, both id lists stay empty, and every mapped subfolder
            // and every item with a Document in this folder is deleted.
            var physicalFolderPath = projectFolder.GetLocalFolder();

            #region Populate folders

            var actualFolderIds = new List<string>();

            if (System.IO.Directory.Exists(physicalFolderPath))
            {
                foreach (var subfolderPath in System.IO.Directory.GetDirectories(physicalFolderPath))
                {
                    // Each discovered path is converted before it is used as an id, so the id and
                    // RepositoryPath of new folders stay the same form as the ids they are matched
                    // against.
                    var folderNetworkPath = subfolderPath.GetNetworkPathFromMappedDrivePath();
                    actualFolderIds.Add(folderNetworkPath);

                    var projectSubFolder = projectFolder.Folders.FirstOrDefault(f => f.MappedRepositoryFolder != null && f.MappedRepositoryFolder.RepositoryId == folderNetworkPath);
                    if (projectSubFolder != null)
                    {
                        // Existing local folders are only recursed into; their name and path are
                        // not refreshed.
                        PopulateLocalItems(project, projectSubFolder);
                    }
                    else
                    {
                        var folderName = System.IO.Path.GetFileName(subfolderPath);

                        var newProjectSubFolder = new ProjectFolder
                        {
                            Name = folderName,
                            FolderRole = projectFolder.FolderRole,
                            PopulateWithBoundContent = true,
                            ParentFolder = projectFolder,
                            MappedRepositoryFolder = new RepositoryObjectRef
                            {
                                RepositoryId = folderNetworkPath,
                                Repository = new Repository { RepositoryType = RepositoryType.Local },
                                RepositoryPath = folderNetworkPath,
                                OriginalName = folderName
                            }
                        };
                        PopulateLocalItems(project, newProjectSubFolder);
                        projectFolder.Add(newProjectSubFolder);
                    }
                }
            }

            //remove deleted folder
            var toDeleteFolders = projectFolder.Folders.Where(f => f.MappedRepositoryFolder != null && !actualFolderIds.Contains(f.MappedRepositoryFolder.RepositoryId)).ToList();
            
            // Deletes mapped subfolders that have no matching directory on disk, including the
            // whole subtree below each one.
            if (toDeleteFolders.Any())
                DeleteFolders(project, projectFolder, toDeleteFolders);

            #endregion

            #region Populate items

            var actualDocumentIds = new List<string>();
            if (System.IO.Directory.Exists(physicalFolderPath))
            {
                foreach (var docPath in System.IO.Directory.GetFiles(physicalFolderPath))
                {
                    var docNetworkPath = docPath.GetNetworkPathFromMappedDrivePath();
                    actualDocumentIds.Add(docNetworkPath);

                    var docName = System.IO.Path.GetFileName(docPath);

                    // Items are matched by their converted full path. A renamed file therefore
                    // looks like a removed file plus a new one.
                    var projectItem = projectFolder.Items.FirstOrDefault(i => i.Document != null && i.Document.RepositoryId == docNetworkPath);
                    if (projectItem != null)
                    {
                        // The name is the only property refreshed for a local item that already
                        // exists.
                        projectItem.Name = docName;
                    }
                    else
                    {
                        var newProjectItem = new ProjectItem
                        {
                            Name = docName,
                            ParentFolder = projectFolder,
                            Document = new RepositoryObjectRef
                            {
                                RepositoryId = docNetworkPath,
                                Repository = new Repository
                                {
                                    RepositoryType = RepositoryType.Local
                                },
                                RepositoryPath = docNetworkPath,
                                OriginalName = docName
                            },
                            IsActive = true
                        };

                        project.Add(newProjectItem);
                        projectFolder.Add(newProjectItem);
                    }
                }
            }

            // Removes items with a Document whose path is no longer among the files listed in the
            // directory.
            var notFoundInDmsItems = projectFolder.Items.Where(i => i.Document != null && !actualDocumentIds.Contains(i.Document.RepositoryId)).ToList();

            if (notFoundInDmsItems.Any())
                DeleteItems(project, projectFolder, notFoundInDmsItems);

            #endregion

            projectFolder.SortSubFoldersByName();
        }

        #endregion Local

        /// <summary>
        /// Returns all master projects that have link to at least one item in items list
        /// </summary>
        /// <param name="project"></param>
        /// <param name="items">Child items</param>
        /// <returns></returns>
        public static List<ProjectItem> GetMasterProjects(this Project project, List<ProjectItem> items)
        {
            // Several input items can share one master, so the results are gathered first and
            // repeats are dropped at the end.
            var result = new List<ProjectItem>();
            // Null entries and items without a Document are skipped.
            foreach (var item in items.Where(itm => itm != null && itm.Document != null))
            {
                // A master is any item in a MainFiles folder with an attachment that points at the
                // child's Id.
                var masters = project.ItemsFlat.Where(itm => itm.ParentFolder != null && itm.ParentFolder.FolderRole == FolderRole.MainFiles && itm.Attachments != null && itm.Attachments.Any(at => at.ProjectItem != null && at.ProjectItem.Id == item.Id));

                result.AddRange(masters);
            }

            // Distinct makes a master that links to several of the given items appear once.
            return result.Distinct().ToList();
        }

        #region Projects 

        /// <summary>
        /// Creates project attribute sources in current project from contained projects in folders and current project
        /// </summary>
        /// <param name="project">Current project</param>
        public static void CreateProjectAttributeSources(this Project project)
        {
            // The sources are the Main folders mapped to PW that the Dms provider reports as
            // projects. Each becomes an attributes source with its mapped folder as WorkArea.
            var folderSources = project.Folders.Where(f => f.FolderRole == FolderRole.Main && f.IsPwMapped && PwdiProjectPresentationDms.Dms.Provider.Folder.IsProject(f.MappedRepositoryFolder.RepositoryId)).ToList();

            var metchesCurrent = false;
            foreach (var folderSource in folderSources)
            {
                var source = new ProjectAttributesSource
                {
                    Id = Guid.NewGuid(),
                    Name = folderSource.Name,
                    WorkArea = folderSource.MappedRepositoryFolder
                };

                // An empty Guid means the folder has no connected project. The source is still
                // added, just without a connected id.
                var folderProjectId = PwdiProjectPresentationDms.Dms.Provider.Folder.GetConnectedProject(folderSource.MappedRepositoryFolder.RepositoryId);

                if (folderProjectId != Guid.Empty)
                {
                    source.ConnectedProjectId = folderProjectId.ToString();
                    // The Guid is compared in its default string form against the project's stored
                    // ConnectProjectId. Only a match copies the connected name and counts as
                    // covering the current project.
                    if (source.ConnectedProjectId == project.ConnectProjectId)
                    {
                        source.ConnectedProjectName = project.ConnectProjectName;
                        metchesCurrent = true;
                    } 
                }

                project.Add(source);
            }

            // If no folder source covered the project's own connected project, an extra source is
            // added for it, with no WorkArea.
            if (!metchesCurrent && !string.IsNullOrEmpty(project.ConnectProjectId))
            {
                var source = new ProjectAttributesSource
                {
                    Id = Guid.NewGuid(),
                    Name = project.ConnectProjectName,
                    ConnectedProjectName = project.ConnectProjectName,
                    ConnectedProjectId = project.ConnectProjectId
                };

                project.Add(source);
            }
        }

        #endregion Projects

        #region Version switching

        /// <summary>
        /// Finds all attachments that depends on current project item to switch them to different version
        /// </summary>
        /// <param name="pi">Project item that was switched</param>
        /// <returns>Returns all attachemnts that depend on current project item</returns>
        public static IEnumerable<Attachment> GetAttachmentsAffectedByVersionSwitchTo(this ProjectItem pi)
        {
            if (pi.IsActive) // if current selected item is active then no need to switch anything
                return new List<Attachment>();

            // The list covers the item and all of its other versions, ordered by DmsVersionSeq.
            var currentVersions = pi.GetAllVersions();

            if (!currentVersions.Any())
                return new List<Attachment>();

            // Attachments are matched by the id of any version, so a link to an older or newer
            // version of the same document is found as well.
            var referenceItemIds = currentVersions.Select(v => v.Id);

            // Only attachments owned by items in MainFiles folders are considered, and Distinct
            // stops one attachment from being reported twice.
            return pi.ParentFolder.Project.ItemsFlat.Where(itm => itm.ParentFolder != null && itm.ParentFolder.FolderRole == FolderRole.MainFiles)
                         .Select(itm => itm.Attachments.Where(att => att.ProjectItem != null && referenceItemIds.Contains(att.ProjectItem.Id)))
                         .SelectMany(a => a).Distinct().ToList();
        }

        /// <summary>
        /// Switch all links that has non-active version to an actual active versions of this items
        /// </summary>
        /// <param name="projectDocument">Current project document</param>
        /// <param name="folder">Folder. Default is all project</param>
        /// <param name="ignoreProjectSettings">Defalt is false. Means that current method recognize current project settings to switch link to most ractual enabled control versions.</param>
        /// <returns></returns>
        public static IEnumerable<Attachment> SwitchToActiveVersions(this SolriLia.ProjectDocument projectDocument, ProjectFolder folder = null, bool ignoreProjectSettings = false)
        {
            var affectedAttachments = new List<Attachment>();
            // Each DmsIncoming folder is handled on its own; the folder parameter does not limit
            // the loop.
            foreach (var outFolder in projectDocument.Project.Folders.Where(f => f.FolderRole == FolderRole.DmsIncoming))
            {
                var dic = outFolder.Items.Where(itm => string.IsNullOrEmpty(itm.Version)).ToDictionary(r => r, r => r.GetOtherVersions()); // Get all version heads as keys with withers as items in the list

                var result = dic.Where(pair => pair.Value.Count == 0); // select all where no other links

                var resultOther = dic.Where(pair => pair.Value.Any());

                // When project settings are honoured and UseMostRecentLinks is off, a head whose
                // group already has an active version is left alone. Otherwise every head is
                // activated. For example, a head H with an active version v2 keeps v2 in the first
                // case and is switched back to H in the second.
                if (!ignoreProjectSettings && !projectDocument.Project.UseMostRecentLinks)
                    resultOther = resultOther.Where(p => !p.Value.Any(pi => pi.IsActive));

                // Heads without other versions are always included, since nothing else could be
                // active for them.
                var resultFinal = result.ToList();

                resultFinal.AddRange(resultOther);

                // SetAsActiveVersion is called with false as its second argument for every chosen
                // head.
                foreach (var res in resultFinal)
                    projectDocument.SetAsActiveVersion(res.Key, false);
            }

            return affectedAttachments;
        }

        /// <summary>
        /// Returns the item together with its other versions, highest DmsVersionSeq first. For
        /// example, sequences 3, 1, 2 come out as 3, 2, 1; ties keep their incoming order.
        /// </summary>
        public static List<ProjectItem> GetAllVersions(this ProjectItem pi)
        {
            var others = pi.GetOtherVersions();
            others.Add(pi);

            return others.OrderByDescending(itm => itm.DmsVersionSeq).ToList();
        }

        public static IEnumerable<ProjectItem> GetVersionsHeads(this IEnumerable<ProjectItem> pis)
        {
            // Each item is expanded to its full version group, so a folder holding only a non-head
            // version still yields that version's head. Distinct collapses groups reached from
            // several members, and only entries with an empty Version survive.
            return pis.Select(pi => pi.GetAllVersions()).SelectMany(a => a).Distinct().Where(pi => string.IsNullOrEmpty(pi.Version));
        }

        public static IEnumerable<ProjectItem> GetGroupedByVersionItems(this ProjectFolder pf)
        {
            var resultList = new List<ProjectItem>();
            // Heads are ordered by Name, and each head is followed directly by its other versions
            // in the order GetOtherVersions gives.
            foreach (var head in pf.Items.GetVersionsHeads().OrderBy(h => h.Name))
            {
                resultList.Add(head);
                resultList.AddRange(head.GetOtherVersions());
            }

            return resultList;
        }

        public static IEnumerable<ProjectItem> GetActiveVersionItems(this ProjectFolder pf)
        {
            var resultList = new List<ProjectItem>();
            foreach (var head in pf.Items.GetVersionsHeads().OrderBy(h => h.Name))
            {
                // The first active other version represents the group. Without one, the head
                // stands in, whether or not it is itself marked active.
                var activeItem = head.GetOtherVersions().FirstOrDefault(it => it.IsActive);
                if (activeItem != null)
                {
                    resultList.Add(activeItem);
                }
                else
                {
                    resultList.Add(head);
                }
            }

            return resultList;
        }

        /// <summary>
        /// Points the attachment at the version with Id toActivate and makes that version the
        /// active one of its group. It returns false when the attachment has no item or when no
        /// such version is found.
        /// </summary>
        public static bool SwitchToActiveVersion(this Attachment att, Guid toActivate)
        {
            if (att.ProjectItem == null)
                return false;

            // The currently active version is looked up among the attachment item's other
            // versions, not including the item itself.
            var previousActive = att.ProjectItem.GetOtherVersions().FirstOrDefault(it => it.IsActive);

            if (previousActive != null)
            {
                // If the requested version is already active, the attachment is simply moved onto
                // it when needed, and its previous item is marked inactive.
                if (previousActive.Id == toActivate)
                {
                    if (att.ProjectItem != previousActive)
                    {
                        att.ProjectItem.IsActive = false;
                        att.ProjectItem = previousActive;
                    }

                    return true; // nothing to do. in this case setting will not changed, but return was a success
                }

                // The old active version is cleared before the new one is searched for, so at most
                // one version in the group is left active.
                previousActive.IsActive = false;
            }

            // toActivate is searched for only among GetOtherVersions of the attachment's current
            // item.
            var newActive = att.ProjectItem.GetOtherVersions().FirstOrDefault(it => it.Id == toActivate);

            if (newActive == null)
                return false;

            newActive.IsActive = true;
            att.ProjectItem = newActive;

            return true;
        }

        #endregion Version switching

        /// <summary>
        /// Check if it is possible to assign Documet.RepositoryId to current item. It is possible when no other items in the same folder and have same reference RepositoryId. Also if item is locate in main, it should be unique in all project
        /// </summary>
        /// <param name="item">Item that needs to check for Repository Id</param>
        /// <param name="repositoryId">Document.RepositoryId value for item</param>
        /// <returns></returns>
        public static bool CanSetRepositoryId(this ProjectItem item, string repositoryId)
        {
            // With no parent folder there is nothing to clash with yet.
            if (item.ParentFolder == null) // no more checks is needed if item add first time
                return true;

            // Excluding the same Id lets an item set its own current repository id again. Another
            // item in the folder holding the same id blocks the change.
            if (item.ParentFolder.Items.Any(itm => itm.Document != null && itm.Document.RepositoryId == repositoryId && itm.Id != item.Id)) // not allowed to add same document in the same folder twice or more
                return false;

            // For MainFiles, the uniqueness check spans every MainFiles folder of the project, not
            // just the parent folder.
            if (item.ParentFolder.FolderRole == FolderRole.MainFiles && item.ParentFolder.Project.Folders.Where(f => f.FolderRole == FolderRole.MainFiles).Any(f => f.Items.Any(itm => itm.Document != null && itm.Document.RepositoryId == repositoryId && itm.Id != item.Id))) // not allowed to add the same document in main twice or more
                return false;

            return true;
        }

        public static BoundLocationState GetBoundLocationState(this ProjectFolder projectFolder)
        {
            // A folder with no mapping, or a mapping with an empty id, counts as NotSet before any
            // storage is touched.
            if (projectFolder.MappedRepositoryFolder == null)
                return BoundLocationState.NotSet;

            if (String.IsNullOrEmpty(projectFolder.MappedRepositoryFolder.RepositoryId))
                return BoundLocationState.NotSet;

            // For local storage, RepositoryId is the stored network path itself, so existence is
            // checked directly on it.
            if (projectFolder.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.Local)
            {
                if (!System.IO.Directory.Exists(projectFolder.MappedRepositoryFolder.RepositoryId))
                    return BoundLocationState.NotAvailable;
                return BoundLocationState.Available;
            }
            if (projectFolder.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.PW)
            {
                // A PW folder counts as available when the provider can resolve a non-empty
                // moniker for its id.
                if (String.IsNullOrEmpty(PwdiProjectPresentationDms.Dms.Provider.Folder.GetMoniker(projectFolder.MappedRepositoryFolder.RepositoryId)))
                    return BoundLocationState.NotAvailable;
                return BoundLocationState.Available;
            }
            if (projectFolder.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.ProjectShare)
            {
                // A share folder must both resolve and report Exist. Any other repository type
                // falls through to Unknown.
                var physicalFolder = projectFolder.GetShareFolder();
                if (physicalFolder == null)
                    return BoundLocationState.NotAvailable;

                if (!physicalFolder.Exist)
                    return BoundLocationState.NotAvailable;

                return BoundLocationState.Available;
            }

            return BoundLocationState.Unknown;
        }

        public static BoundLocationState GetBoundLocationState(this ProjectItem projectItem)
        {
            // The item checks follow the folder checks, except that local entries are tested as
            // files and there is a RevitServer branch.
            if (projectItem.Document == null)
                return BoundLocationState.NotSet;

            if (String.IsNullOrEmpty(projectItem.Document.RepositoryId))
                return BoundLocationState.NotSet;

            if (projectItem.Document.Repository.RepositoryType == RepositoryType.Local)
            {
                if (!System.IO.File.Exists(projectItem.Document.RepositoryId))
                    return BoundLocationState.NotAvailable;

                return BoundLocationState.Available;
            }
            if (projectItem.Document.Repository.RepositoryType == RepositoryType.PW)
            {
                if (String.IsNullOrEmpty(PwdiProjectPresentationDms.Dms.Provider.DocumentInfo.GetMoniker(projectItem.Document.RepositoryId)))
                    return BoundLocationState.NotAvailable;

                return BoundLocationState.Available;
            }
            if (projectItem.Document.Repository.RepositoryType == RepositoryType.ProjectShare)
            {
                // The share file is found through its parent folder, using the ParentRepositoryId
                // recorded at population and the project's ConnectProjectId.
                var folder = ConnectClient.ConnectClient.Instance.GetParticularProjectFolder(projectItem.ParentFolder.Project.ConnectProjectId, projectItem.Document.ParentRepositoryId);
                if (folder == null)
                    return BoundLocationState.NotAvailable;

                // The file is matched by IdString within that folder's Files, and it must also
                // report Exist.
                var file = folder.Files.FirstOrDefault(f => f.IdString == projectItem.Document.RepositoryId);
                if (file == null)
                    return BoundLocationState.NotAvailable;

                if (!file.Exist)
                    return BoundLocationState.NotAvailable;

                return BoundLocationState.Available;
            }
            if (projectItem.Document.Repository.RepositoryType == RepositoryType.RevitServer)
            {
                // The provider uses the Revit year from AppUtils. Any exception is swallowed, and
                // a model that cannot be confirmed ends as Unknown rather than NotAvailable.
                try
                {
                    var provider = new RevitServerProvider(AppUtils.GetRevitVersionYear());
                    if (provider.IsValid && provider.GetModelInfo(projectItem.Document.RepositoryId) != null)
                        return BoundLocationState.Available;
                    // ignored. if file is not exist RevitServerProvider throws internal exception.
                } catch {}
            }

            return BoundLocationState.Unknown;
        }

        /// <summary> 
        /// Returns currently bounded document status for provided Revit version
        /// </summary>    
        public static BoundLocationState GetBoundRevitLocationState(this ProjectItem projectItem, string revitVer)
        {
            // Only RevitServer items are accepted. Any other type throws NotSupportedException
            // instead of returning a state.
            if(projectItem.Document.Repository.RepositoryType != RepositoryType.RevitServer)
                throw new NotSupportedException("Item is not located on Revit Server");
            try
            {
                // The caller's version string picks the provider. A failure or exception gives
                // NotAvailable here, unlike the general item check.
                var provider = new RevitServerProvider(revitVer);
                if (provider.IsValid && provider.GetModelInfo(projectItem.Document.RepositoryId) != null)
                    return BoundLocationState.Available;
            } 
            catch {}

            return BoundLocationState.NotAvailable;
        }

        public static bool CanSwitchVersion(this ProjectItem projectItem, ILinkService linkReloader)
        {
            // Wraps the single item so that both overloads share the same prompt and save flow.
            return CanSwitchVersion(new List<ProjectItem>() { projectItem}, linkReloader);
        }

        public static bool CanSwitchVersion(this List<ProjectItem> projectItems, ILinkService linkReloader)
        {
            // If no master holds unsaved links to these items, switching may go ahead without
            // asking.
            var notSaved = linkReloader.GetMastersWithNotSaveLinksTo(projectItems);
            if (!notSaved.Any())
                return true;

            // Aggregate is safe here because the list was just shown to be non-empty. The names
            // are joined with "\n\r" for the message box.
            var mastersList = notSaved.Select(m => m.Name).Aggregate((a, b) => a + "\n\r" + b);

            // Answering No cancels the switch. Answering Yes goes on to save the masters.
            if (Ump.Provider.MsgBox(string.Format(LocalizedStrings.NotSavedLinksVersionSwitchQuestion, mastersList), LocalizedStrings.Error, MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.No)
                return false;

            // The masters are saved, and any that still remain unsaved are reported and block the
            // switch.
            notSaved = linkReloader.SaveMastersWithLinksTo(projectItems);
            if (!notSaved.Any())
                return true;

            mastersList = notSaved.Select(m => m.Name).Aggregate((a, b) => a + "\n\r" + b);

            // The failure is only reported; the method then returns false and the version stays as
            // it was.
            Ump.Provider.MsgBox(string.Format(LocalizedStrings.NotSavedLinksVersionSwitchError, mastersList), LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Error);

            return false;
        }
    }
}
