/*
 * Finds which open Revit documents reference given project items, or any of their other versions,
 * through their project links. It can count those documents, list them, save or sync them, or
 * reload chosen attachments in them. Every method walks
 * Application.Instance.UIApp.Application.Documents and skips documents that are no longer valid or
 * have no project item. Items are matched by Id. SaveMastersWithLinksTo changes the active
 * document while it saves, then switches back to the one that was active at the start.
 */
using PwdiProject;
using PwdiProjectPresentation.Links;
using System;
using System.Collections.Generic;
using System.Linq;
using Ump = PwdiProjectPresentation.Messages.Ump;

namespace ProjectPlugin.Utils
{
    public class LinkReloader : ILinkService
    {
        /// <summary>
        /// Gets total count of usages in all active documents(with project)
        /// </summary>
        /// <param name="projectItem"></param>
        /// <returns></returns>
        public int GetUsagesInActiveDocumentsCount(ProjectItem projectItem)
        {
            int usagesCount = 0;
            // The item and its other versions form the match set, so a reference to any version
            // counts as a usage.
            var itemsToVerify = new List<ProjectItem> { projectItem };
            itemsToVerify.AddRange(projectItem.GetOtherVersions());

            // Each document counts at most once, however many matching references it holds: two
            // documents that each reference three versions of the item give 2.
            foreach (Autodesk.Revit.DB.Document doc in Application.Instance.UIApp.Application.Documents)
            {
                if (doc.IsValidObject == true)
                {
                    var docitem = RevitUtils.GetProjectItem(doc);
                    // Documents with no project item are neither counted nor inspected further.
                    if (docitem == null)
                    {
                        continue;
                    }
                    // References are gathered for the project that owns the document item's parent
                    // folder.
                    var referencedItems = ReferenceUtils.GetReferencesForProject(doc, docitem.ParentFolder.Project);
                    var docHasPrLink = referencedItems.Any(at => at.ProjectItem != null && itemsToVerify.Any(nit => nit.Id == at.ProjectItem.Id));
                    if (docHasPrLink)
                    {
                        usagesCount++;
                    }
                }
            }
            return usagesCount;
        }

        /// <summary>
        /// Gets list of masters that have links to items but do not have an attachment.
        /// </summary>
        /// <param name="itemsToVerify"></param>
        /// <returns></returns>
        public List<ProjectItem> GetMastersWithNotSaveLinksTo(List<ProjectItem> itemsToVerify)
        {
            var masterItemsWithNotSaveLinks = new List<ProjectItem>();

            // The search set is every given item followed by its other versions; duplicates are
            // not removed.
            var itemsToSearchFor = new List<ProjectItem>();
            foreach (var item in itemsToVerify)
            {
                itemsToSearchFor.Add(item);
                itemsToSearchFor.AddRange(item.GetOtherVersions());
            }

            foreach (Autodesk.Revit.DB.Document doc in Application.Instance.UIApp.Application.Documents)
            {
                if (doc.IsValidObject == true)
                {
                    var docitem = RevitUtils.GetProjectItem(doc);
                    if (docitem == null)
                    {
                        //doc does not have project reference
                        continue;
                    }
                    // notAttached keeps the items in the search set that no attachment of the
                    // document points to by Id. If all are already attached, the reference lookup
                    // below is skipped.
                    var notAttached = itemsToSearchFor.Where(itm => !docitem.Attachments.Any(at => at.ProjectItem != null && at.ProjectItem.Id == itm.Id)).ToList();
                    if (notAttached.Any() == true)
                    {
                        //there is an item that is not attached (might not have)
                        var referencedItems = ReferenceUtils.GetReferencesForProject(doc, docitem.ParentFolder.Project);
                        // Only references to unattached items count. With item A and its other
                        // version B, where A is attached and the document references B, the
                        // document is listed.
                        var docHasPrLink = referencedItems.Any(at => at.ProjectItem != null && notAttached.Any(nit => nit.Id == at.ProjectItem.Id));
                        if (docHasPrLink == true)
                        {
                            // Each qualifying document adds its project item once, since the
                            // document loop visits each document once.
                            masterItemsWithNotSaveLinks.Add(docitem);
                        }
                    }
                }
            }

            return masterItemsWithNotSaveLinks;
        }

        /// <summary>
        /// Saves masters that have links to items but do not have an attachment.
        /// </summary>
        /// <param name="itemsToVerify"></param>
        /// <returns></returns>
        public List<ProjectItem> SaveMastersWithLinksTo(List<ProjectItem> itemsToVerify)
        {
            var list = new List<ProjectItem>();

            var itemsToSearchFor = new List<ProjectItem>();
            foreach (var item in itemsToVerify)
            {
                itemsToSearchFor.Add(item);
                itemsToSearchFor.AddRange(item.GetOtherVersions());
            }

            // The active document is captured here so it can be restored after the loop activates
            // other documents.
            var activeDocument = Application.Instance.UIApp.ActiveUIDocument;
            foreach (Autodesk.Revit.DB.Document doc in Application.Instance.UIApp.Application.Documents)
            {
                if (doc.IsValidObject == true)
                {
                    var docitem = RevitUtils.GetProjectItem(doc);
                    if (docitem == null)
                    {
                        //doc does not have project reference
                        continue;
                    }
                    //Get not attached items
                    var notAttached = itemsToSearchFor.Where(itm => !docitem.Attachments.Any(at => at.ProjectItem != null && at.ProjectItem.Id == itm.Id)).ToList();
                    //Check not attached items;
                    if (notAttached.Any() == true)
                    {
                        //there is an item that is not attached (might not have)
                        var referencedItems = ReferenceUtils.GetReferencesForProject(doc, docitem.ParentFolder.Project);
                        var docHasPrLink = referencedItems.Any(at => at.ProjectItem != null && notAttached.Any(nit => nit.Id == at.ProjectItem.Id));
                        if (docHasPrLink == true)
                        {
                            //save
                            Application.Instance.UIApp.OpenAndActivateDocument(doc.PathName);
                            IntegrationServices.Basic.SaveOrSyncActiveDocument();
                            //refresh doc project reference after sync(new version).
                            var updatedDocitem = RevitUtils.GetProjectItem(doc);
                            //refresh not attached items: it could files that attached before sync
                            notAttached = itemsToSearchFor.Where(itm => !updatedDocitem.Attachments.Any(at => at.ProjectItem != null && at.ProjectItem.Id == itm.Id)).ToList();
                            // The reference list from before the save is reused; only the
                            // attachment check is refreshed. The entry added is the project item
                            // read before the save.
                            var hasLinks = referencedItems.Any(at => at.ProjectItem != null && notAttached.Any(nit => nit.Id == at.ProjectItem.Id));
                            if (hasLinks == true)
                            {
                                list.Add(docitem);
                            }
                        }
                    }
                }
            }

            //Back to started document 
            if (activeDocument != Application.Instance.UIApp.ActiveUIDocument)
            {
                if (activeDocument != null &&
                   activeDocument.Document != null &&
                   !String.IsNullOrEmpty(activeDocument.Document.PathName))
                {
                    Application.Instance.UIApp.OpenAndActivateDocument(activeDocument.Document.PathName);
                }
            }

            // The result lists masters that still reference unattached items after being saved,
            // not every master that was saved.
            return list;
        }

        /// <summary>
        /// Reload list of given links. Warn messge if link was not loaded.
        /// </summary>
        /// <param name="links"></param>
        public bool ReloadLinks(List<Attachment> links)
        {
            // Attachments are grouped by their MasterObject, cast to ProjectItem, and keyed by
            // that item's Id so each document can look up its own links.
            var linkParentGroups = links.GroupBy(l=>(ProjectItem)l.MasterObject).ToDictionary(g => g.Key.Id, g => g.ToList());
            if (!linkParentGroups.Any())
            {
                // An empty input returns true without touching any document or showing a message.
                return true;
            }

            // ReloadReference receives this list by ref, and attachments that could not be
            // reloaded are collected in it.
            var RefsCannotReload = new List<Attachment>();
            foreach (Autodesk.Revit.DB.Document doc in Application.Instance.UIApp.Application.Documents)
            {
                if (doc.IsValidObject == true)
                {
                    var docitem = RevitUtils.GetProjectItem(doc);
                    List<Attachment> parentLinks;
                    // Only documents whose project item Id is a key in the groups have their links
                    // reloaded.
                    if (docitem != null && linkParentGroups.TryGetValue(docitem.Id, out parentLinks))
                    {
                        foreach (var link in parentLinks)
                        {
                            ProjectCmdHandlers.ReloadAttachmentCommandPwdiHandler.ReloadReference(doc, link, ref RefsCannotReload);
                        }
                    }
                }

            }
            if (RefsCannotReload.Any() == true)
            {
                // Names are joined with newlines. Aggregate without a seed needs a non-empty
                // sequence, which the check above ensures.
                string refsNames = RefsCannotReload.Select(r => r.Name).Aggregate((a, b) => a + "\n" + b);
                Ump.Provider.MsgBox(string.Format(LocalizedStrings.RefDocumentsCannotReload, refsNames), LocalizedStrings.ReloadLinks, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation);
            }
            // The method returns true in every case; failed reloads are reported only through the
            // message box.
            return true;
        }
    }
}
