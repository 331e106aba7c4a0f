/*
 * Counts, finds, saves and reloads links between project items and the Revit documents currently
 * open. Each public method walks the open documents of the Revit application, skipping invalid
 * documents and any for which RevitUtils.GetProjectItem returns null. It then matches project item
 * Ids, including other versions from GetOtherVersions, against the references ReferenceUtils
 * reports for that document's project. SaveMastersWithLinksTo switches the active document while
 * it works and reactivates the starting one afterwards. ReloadLinks groups attachments by master
 * item and reloads each group in the open document for that master.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using ZalteRen;

namespace ProjectPlugin.Utils {
  public class LinkReloader : ZalteRenPresentation.Links.ILinkService {
    /// <summary>
    /// Counts documents rather than references, so a document that references two versions of the
    /// item still adds only 1.
    /// </summary>
    public int GetUsagesInActiveDocumentsCount(ProjectItem projectItem) {
      int result = 0;
      List<ProjectItem> itemsToVerify = new List<ProjectItem> { projectItem };
      // Other versions are added so that a link to any version of the item counts as a usage.
      itemsToVerify.AddRange(projectItem.GetOtherVersions());
      foreach(Document revitDocument in Application.Instance.UIApp.Application.Documents) {
        if(!revitDocument.IsValidObject) continue;
        ProjectItem doc = RevitUtils.GetProjectItem(revitDocument);
        if (null == doc) continue;
        List<Attachment> references = ReferenceUtils.GetReferencesForProject(revitDocument, doc.ParentFolder.Project);
        if (references.Any(at => (at.ProjectItem != null && itemsToVerify.Any(nit => nit.Id == at.ProjectItem.Id)))) {
          result++;
        }
      }
      return result;
    }
    /// <summary>
    /// Returns documents whose live references point to an item or version not yet in their stored
    /// Attachments. For example, if item X has versions A and B, the document's Attachments hold A
    /// and its references hold B, then B is unattached and referenced, so the document is returned.
    /// </summary>
    public List<ProjectItem> GetMastersWithNotSaveLinksTo(List<ProjectItem> itemsToVerify) {
      List<ProjectItem> result = new List<ProjectItem>();
      List<ProjectItem> allitems = new List<ProjectItem>();
      foreach(ProjectItem it in itemsToVerify) {
        allitems.Add(it);
        allitems.AddRange(it.GetOtherVersions());
      }
      foreach(Document revitDocument in Application.Instance.UIApp.Application.Documents) {
        if(!revitDocument.IsValidObject) continue;
        ProjectItem docitem = RevitUtils.GetProjectItem(revitDocument);
        if (null == docitem) continue;
        var notAttachedItems = allitems.Where(itm => !docitem.Attachments.Any(at => at.ProjectItem != null && at.ProjectItem.Id == itm.Id)).ToList();
        // When every item is already recorded as an attachment, the reference query is skipped for
        // that document.
        if (!notAttachedItems.Any()) continue;
        List<Attachment> references = ReferenceUtils.GetReferencesForProject(revitDocument, docitem.ParentFolder.Project);
        if (references.Any(at => (at.ProjectItem != null && notAttachedItems.Any(nit => nit.Id == at.ProjectItem.Id)))) {
          result.Add(docitem);
        }      
      }
      return result;
    }
    /// <summary>
    /// Finds documents the same way as GetMastersWithNotSaveLinksTo, saves or syncs each one, and
    /// then checks again. It returns only documents that still have unrecorded links after saving.
    /// </summary>
    public List<ProjectItem> SaveMastersWithLinksTo(List<ProjectItem> itemsToVerify) {
      List<ProjectItem> result = new List<ProjectItem>();
      List<ProjectItem> allitems = new List<ProjectItem>();
      foreach(ProjectItem it in itemsToVerify) {
        allitems.Add(it);
        allitems.AddRange(it.GetOtherVersions());
      }
      // Remembered so that the user's starting document can be made active again at the end.
      var initailDoc = Application.Instance.UIApp.ActiveUIDocument;
      foreach(Document revitDocument in Application.Instance.UIApp.Application.Documents) {
        if(!revitDocument.IsValidObject) continue;
        ProjectItem docitem = RevitUtils.GetProjectItem(revitDocument);
        if (null == docitem) continue;
        var notAttachedItems = allitems.Where(itm => !docitem.Attachments.Any(at => at.ProjectItem != null && at.ProjectItem.Id == itm.Id)).ToList();
        if (!notAttachedItems.Any()) continue;
        List<Attachment> references = ReferenceUtils.GetReferencesForProject(revitDocument, docitem.ParentFolder.Project);
        if (references.Any(at => (at.ProjectItem != null && notAttachedItems.Any(nit => nit.Id == at.ProjectItem.Id)))) {
          // The document is activated first because SaveOrSyncActiveDocument works on the active
          // document.
          Application.Instance.UIApp.OpenAndActivateDocument(revitDocument.PathName);
          IntegrationServices.Basic.SaveOrSyncActiveDocument();
          // The project item is read again so that the check sees the Attachments as they are
          // after saving; the references list from before the save is reused.
          var updatedDocitem = RevitUtils.GetProjectItem(revitDocument);
          notAttachedItems = allitems.Where(itm => !updatedDocitem.Attachments.Any(at => at.ProjectItem != null && at.ProjectItem.Id == itm.Id)).ToList();
          if (references.Any(at => (at.ProjectItem != null && notAttachedItems.Any(nit => nit.Id == at.ProjectItem.Id)))) {
            result.Add(docitem);
          }
        }      
      }
      // The starting document is reopened only if the active document changed and the starting one
      // has a non-empty path, since it is reopened by path.
      if (initailDoc != Application.Instance.UIApp.ActiveUIDocument && initailDoc != null && initailDoc.Document != null && !String.IsNullOrEmpty(initailDoc.Document.PathName)) {
        Application.Instance.UIApp.OpenAndActivateDocument(initailDoc.Document.PathName);
      }
      return result;
    }
    public bool ReloadLinks(List<Attachment> links) {
      // The cast throws if a MasterObject is not a ProjectItem. ToDictionary throws if two groups
      // have keys with the same Id.
      var mastersAndLinks = links.GroupBy(l => (ProjectItem)l.MasterObject).ToDictionary(g => g.Key.Id, g => g.ToList());
      
      // An empty links list returns true without touching any document.
      if (!mastersAndLinks.Any()) return true;
      List<Attachment> refsWithErrors = new List<Attachment>();
      foreach(Document revitDocument in Application.Instance.UIApp.Application.Documents) {
        if(!revitDocument.IsValidObject) continue;
        ProjectItem docitem = RevitUtils.GetProjectItem(revitDocument);
        List<Attachment> references;
        if (null == docitem) continue;
        if (!mastersAndLinks.TryGetValue(docitem.Id, out references)) continue;
        // ReloadReference receives refsWithErrors by ref, so failures from every document collect
        // in one list.
        foreach(Attachment ref_ in references)
          ProjectCmdHandlers.ReloadAttachmentCommandGarlavelHandler.ReloadReference(revitDocument, ref_, ref refsWithErrors);
      }

      // All failed names are joined with newlines into one warning. The Any check keeps Aggregate
      // from running on an empty sequence.
      if (refsWithErrors.Any()) {
        ZalteRenPresentation.Messages.Ump.Provider.MsgBox(
          String.Format(LocalizedStrings.RefDocumentsCannotReload, 
          refsWithErrors.Select(r => r.Name).Aggregate((a, b) => a + "\n" + b)), LocalizedStrings.ReloadLinks, 
          System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning);
      }

      // Returns true even when some references failed; failures are reported only through the
      // message box.
      return true;
    }
  }
}
