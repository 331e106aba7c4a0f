/*
 * Reloads one linked attachment in the active Revit document. Ended first re-resolves an
 * attachment that lacks a project item, then calls ReloadReference. ReloadReference finds the
 * matching link reference and reloads it, either as a Revit link (through an IFC update for IFC
 * files) or as a CAD link inside a transaction run in command context. It adds the attachment to
 * the caller's list when the element was not reloaded, and Ended shows the names from that list in
 * one warning. ReloadAllAttachmentCommandPwdiHandler reuses ReloadReference with one list shared
 * across all attachments.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using ProjectPlugin.CommandHandlers;
using ProjectPlugin.Utils;
using Autodesk.Revit.DB;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Messages;

namespace ProjectPlugin.ProjectCmdHandlers
{
    public class ReloadAttachmentCommandPwdiHandler : PwdiProjectCmdHandlerBase<Attachment>
    {
        public ReloadAttachmentCommandPwdiHandler() : base(CommandId.ReloadAttachment)
        {
        }

        public override bool WillStart(Attachment attachment)
        {
            return true;
        }

        public override void Ended(Attachment attachment)
        {
            // An attachment without a project item is looked up again in the open project's flat
            // item list, first by its master object's id and then by its own id. It is replaced
            // only when that lookup yields one that has a project item.
            if (null == attachment.ProjectItem)
            {
                var pi = Application.Instance.ProjectDocument.Project.ItemsFlat.FirstOrDefault(it => it.Id == attachment.MasterObject.Id);
                var att = null == pi ? null : pi.Attachments.FirstOrDefault(at => at.Id == attachment.Id);
                if (null != att && null != att.ProjectItem)
                    attachment = att;
            }
            if (null == Application.Instance.UIApp.ActiveUIDocument)
                return;
            // ReloadReference reads ProjectItem directly, so an attachment that still has none
            // after the lookup stops here.
            if (null == attachment.ProjectItem)
                return;
            List<Attachment> referenceToReloadWithMgdLinks = new List<Attachment>();
            ReloadReference(Application.Instance.UIApp.ActiveUIDocument.Document, attachment, ref referenceToReloadWithMgdLinks);
            if (referenceToReloadWithMgdLinks.Any())
                Ump.Provider.MsgBox(String.Format(LocalizedStrings.RefDocumentsCannotReload, referenceToReloadWithMgdLinks.Select(r => r.Name).Aggregate((a, b) => a + "\n" + b)), 
                    LocalizedStrings.ReloadLinks, MessageBoxButton.OK, MessageBoxImage.Exclamation);
        }

        public override bool? CanExecute(Attachment attach)
        {
            return attach != null && Application.Instance.UIApp.ActiveUIDocument != null;
        }

        /// <summary>
        /// Looks up the link reference for the attachment and reloads its element. When the element
        /// is neither a Revit link nor a CAD link that reloaded, it appends the attachment to
        /// referenceToReloadWithMgdLinks. Exceptions are caught: the transaction is rolled back if
        /// still open and an error is written instead of thrown. The list is only appended to, so
        /// callers can share one across calls.
        /// </summary>
        public static void ReloadReference(Autodesk.Revit.DB.Document doc, Attachment attachment, ref List<Attachment> referenceToReloadWithMgdLinks)
        {
            // One transaction object is shared by the lambdas below and by the catch block, which
            // is why the catch can roll it back.
            var pTrans = new Transaction(doc, "RefUpdate");

            try
            {
                var project = attachment.ProjectItem.ParentFolder.Project;
                // Matching is first by project item id, then by the ActualVersionRepositoryId of
                // the item's document. With no match at all the method returns and nothing is
                // reported.
                Attachment ref2 = ReferenceUtils.GetReferencesForProject(doc, project).FirstOrDefault(r => r.ProjectItem.Id == attachment.ProjectItem.Id);
                if (null == ref2)
                {
                    ref2 = ReferenceUtils.GetReferencesForProject(doc, project).FirstOrDefault(r =>
                        r.ProjectItem.Document.ActualVersionRepositoryId == attachment.ProjectItem.Document.ActualVersionRepositoryId);
                    if (null == ref2)
                        return;
                }
                // The extension comes from OriginalName, falling back to FileName when
                // OriginalName has none.
                string extension = Path.GetExtension(ref2.ProjectItem.Document.OriginalName);
                if (string.IsNullOrEmpty(extension))
                    extension = Path.GetExtension(ref2.ProjectItem.Document.FileName);
                string mappedPath = "";
                if (null != extension)
                {
                    bool reviewOk;
                    mappedPath = Application.Instance.ProjectDocument.GetMappedPath(ref2.ProjectItem, true, out reviewOk);
                }
                // The reference's Tag holds the Revit ElementId of the link type.
                var element = doc.GetElement((ElementId)ref2.Tag);
                if (element is RevitLinkType)
                {
                    var link = (RevitLinkType) element;
                    // The extension is lower-cased and searched for inside the joined string, so
                    // .ifc, .ifczip and .ifcxml all take the IFC path.
                    if (null != extension && ".ifc.ifczip.ifcxml".Contains(extension.ToLower()))
                    {
                        PwdiProjectBrowserCommand.ExecuteInCommandContext(() =>
                        {
                            string tempRvtFile = mappedPath + ".rvt";
                            // Any .rvt file left next to the mapped file is deleted first. A
                            // failed delete is ignored, so the update is still attempted.
                            if (File.Exists(tempRvtFile))
                            {
                                try
                                {
                                    File.Delete(tempRvtFile);
                                }
                                catch
                                {
                                }
                            }
                            try
                            {
                                pTrans.Start();
                                link.UpdateFromIFC(doc, mappedPath, mappedPath + ".rvt", true);
                                pTrans.Commit();
                            }
                            catch
                            {
                                pTrans.RollBack();
                                return false;
                            }
                            return true;
                        });
                        // Load runs after the IFC update whatever its outcome. A Revit link always
                        // returns before the list below, so it is never reported.
                        link.Load();
                    }
                    else
                        link.Load();
                    return;
                }
                else if (element is CADLinkType)
                {
                    var link = (CADLinkType) element;
                    var status = PwdiProjectBrowserCommand.ExecuteInCommandContext(() =>
                    {
                        try
                        {
                            pTrans.Start();
                            link.Reload();
                            pTrans.Commit();
                            return true;
                        }
                        catch
                        {
                            pTrans.RollBack();
                            return false;
                        }
                    });
                    // A CAD link that reloaded is finished; one that failed falls through and is
                    // reported.
                    if (status)
                        return;
                }
                // Any other element type, or a failed CAD reload, is reported; a missing element
                // is not.
                if (null != element)
                    referenceToReloadWithMgdLinks.Add(attachment);
            }
            catch
            {
                if (pTrans.HasStarted() && !pTrans.HasEnded())
                    pTrans.RollBack();
                Ump.Provider.WriteError(string.Format(LocalizedStrings.CannotReload, attachment.Name), true);
            }
        }
    }
}
