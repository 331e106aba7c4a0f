/*
 * Checks the open Revit documents that map to a project item against a set of project items, where
 * each given item also brings in the items from its GetOtherVersions. For each document, the
 * references read from the document within its own project are compared by Id with that set, and
 * sometimes with the document item's Attachments list. The comparison is used to count documents
 * that use the items and to find documents whose references include items their Attachments lack.
 * Those documents can be saved or synced and then rechecked. Separately, attachments grouped by
 * master item are reloaded inside the matching open document, and any that end up in the failure
 * list are reported together in one warning.
 */
namespace ProjectPlugin.Utils
{
    using Autodesk.Revit.DB;
    using ZalteRen;
    using ZalteRenPresentation.Links;
    using ZalteRenPresentation.Messages;
    using ZalteRenPresentation;
    using System;
    using System.Collections.Generic;
    using System.Linq;

    public class LinkReloader : ILinkService
    {
        /// <summary>
        /// Counts documents, not references: a document that links the item several times, or links
        /// several of its versions, adds one. Invalid documents and those without a project item
        /// are skipped.
        /// </summary>
        public int GetUsagesInActiveDocumentsCount(ZalteRen.ProjectItem projectItem)
        {
            int count = 0;
            // Matching is by Id, so a link to any other version of the item counts as a usage too.
            var itemsToVerify = new List<ProjectItem>() { projectItem };
            itemsToVerify.AddRange(projectItem.GetOtherVersions());
            foreach (Document d in Application.Instance.UIApp.Application.Documents)
            {
                if (!d.IsValidObject) continue;
                var docitem = RevitUtils.GetProjectItem(d, false);
                if (null == docitem) continue;
                // References are looked up within the project that holds the document's own item,
                // through ParentFolder.Project.
                var attachments = ReferenceUtils.GetReferencesForProject(d, docitem.ParentFolder.Project);
                if (attachments.Any(at => at.ProjectItem != null &&
                    itemsToVerify.Any(nit => nit.Id == at.ProjectItem.Id)))
                    count++;
            }
            return count;
        }
        /// <summary>
        /// A document's item is returned when its references include a given item, or a version of
        /// it, that the item's Attachments list does not hold. Each document is added at most once.
        /// </summary>
        public List<ProjectItem> GetMastersWithNotSaveLinksTo(List<ProjectItem> itemsToVerify)
        {
            List<ProjectItem> result = new List<ProjectItem>();
            var notAttachedItems = new List<ProjectItem>();
            foreach (var itm0 in itemsToVerify) { notAttachedItems.Add(itm0); notAttachedItems.AddRange(itm0.GetOtherVersions()); }
            foreach (Document d in Application.Instance.UIApp.Application.Documents)
            {
                if (!d.IsValidObject) continue;
                var docitem = RevitUtils.GetProjectItem(d, false);
                if (null == docitem) continue;
                // Example: for items A and B, with Attachments holding only A, currentNotAttached
                // is [B]. The document is returned only if it references B.
                var currentNotAttached = notAttachedItems.Where(itm => !docitem.Attachments.Any(at =>
                    at.ProjectItem != null && at.ProjectItem.Id == itm.Id)).ToList();
                // When every item is already attached, the references are never read for that
                // document.
                if (!currentNotAttached.Any()) continue;
                var attachments = ReferenceUtils.GetReferencesForProject(d, docitem.ParentFolder.Project);
                if (attachments.Any(at => at.ProjectItem != null && 
                    currentNotAttached.Any(nit => nit.Id == at.ProjectItem.Id)))
                    result.Add(docitem);
            }
            return result;
        }
        /// <summary>
        /// Applies the same test as GetMastersWithNotSaveLinksTo, but each matching document is
        /// activated, saved or synced, and then checked again. Only documents that still show the
        /// mismatch after saving are returned.
        /// </summary>
        public List<ProjectItem> SaveMastersWithLinksTo(List<ProjectItem> itemsToVerify)
        {
            List<ProjectItem> result = new List<ProjectItem>();
            var notAttachedItems = new List<ProjectItem>();
            foreach (var itm0 in itemsToVerify) { notAttachedItems.Add(itm0); notAttachedItems.AddRange(itm0.GetOtherVersions()); }
            // Captured before the loop because OpenAndActivateDocument changes which document is
            // active.
            var prevUIdoc = Application.Instance.UIApp.ActiveUIDocument;
            foreach (Document d in Application.Instance.UIApp.Application.Documents)
            {
                if (!d.IsValidObject) continue;
                var docitem = RevitUtils.GetProjectItem(d, false);
                if (null == docitem) continue;
                var currentNotAttached = notAttachedItems.Where(itm => !docitem.Attachments.Any(at =>
                    at.ProjectItem != null && at.ProjectItem.Id == itm.Id)).ToList();
                if (!currentNotAttached.Any()) continue;
                var attachments = ReferenceUtils.GetReferencesForProject(d, docitem.ParentFolder.Project);
                if (attachments.Any(at => at.ProjectItem != null &&
                    currentNotAttached.Any(nit => nit.Id == at.ProjectItem.Id)))
                {
                    {
                        // The document must be activated first, because SaveOrSyncActiveDocument
                        // works on whichever document is active.
                        Application.Instance.UIApp.OpenAndActivateDocument(d.PathName);
                        IntegrationServices.Basic.SaveOrSyncActiveDocument();
                        // The item is read again after saving, so the recheck uses the Attachments
                        // as they stand then. The references collected before the save are reused.
                        var updatedDocitem = RevitUtils.GetProjectItem(d, false);
                        currentNotAttached = notAttachedItems.Where(itm => !updatedDocitem.Attachments.Any(at =>
                            at.ProjectItem != null && at.ProjectItem.Id == itm.Id)).ToList();
                        if (attachments.Any(at => at.ProjectItem != null &&
                            currentNotAttached.Any(nit => nit.Id == at.ProjectItem.Id)))
                            result.Add(docitem);

                    }
                }
            }
            // The document that was active at entry is reopened only if activation moved away from
            // it and it has a non-empty path.
            if (prevUIdoc != Application.Instance.UIApp.ActiveUIDocument && prevUIdoc != null &&
                prevUIdoc.Document != null && !string.IsNullOrEmpty(prevUIdoc.Document.PathName))
            {
                Application.Instance.UIApp.OpenAndActivateDocument(prevUIdoc.Document.PathName);
            }
            return result;
        }

        /// <summary>
        /// Attachments are grouped by their MasterObject as a ProjectItem, keyed by its Id. Each
        /// group is reloaded in the open document whose item has that Id. True is returned on every
        /// path, and failures are shown in a message box instead.
        /// </summary>
        public bool ReloadLinks(List<Attachment> links)
        {
            Dictionary<Guid, List<Attachment>> dictionary = links.GroupBy(l => l.MasterObject as ProjectItem).ToDictionary(g => g.Key.Id, g => g.ToList());
            if (!dictionary.Any())
                return true;

            // Passed by ref to ReloadReference. Whatever ends up in it is listed by name in a
            // single warning.
            List<Attachment> list = new List<Attachment>();
            foreach (Document doc in Application.Instance.UIApp.Application.Documents)
            {
                if (!doc.IsValidObject) continue;
                ProjectItem docProjectItem = RevitUtils.GetProjectItem(doc, false);
                if (null == docProjectItem) continue;

                List<Attachment> updatedAttachments;
                // Documents with nothing to reload are skipped. Groups whose master document is
                // not open are never processed.
                if (!dictionary.TryGetValue(docProjectItem.Id, out updatedAttachments))
                    continue;

                foreach (var attachment in updatedAttachments)
                    ProjectPlugin.ProjectCmdHandlers.ReloadAttachmentCommandGarlavelHandler.ReloadReference(doc, attachment, ref list);
            }
            // Names are joined one per line, so "A" and "B" become "A\nB". The Any check guards
            // Aggregate, which needs at least one element.
            if (list.Any())
                Ump.Provider.MsgBox(String.Format(LocalizedStrings.RefDocumentsCannotReload, list.Select(r => r.Name).Aggregate((a, b) => a + "\n" + b)),
                    LocalizedStrings.ReloadLinks, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning);
            return true;
        }
    }
}
