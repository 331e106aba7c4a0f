/*
 * Reloads one attached reference in the active Revit document and reports failures. Ended swaps an
 * attachment that lacks a project item for the project document's copy, then calls
 * ReloadReference, which the reload-all handler also calls for each attachment. ReloadReference
 * finds the document reference for the project item, reads the link type element whose id is
 * stored in its Tag, and reloads it by kind: Revit links, first updated from IFC for IFC files,
 * CAD links and images. Failures with message text are logged and shown, and a found link that was
 * not reloaded is added to the caller's list for one summary warning.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.Exceptions;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Messages;
using ProjectPlugin.CommandHandlers;
using ProjectPlugin.Utils;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Windows;

namespace ProjectPlugin.ProjectCmdHandlers
{
    public class ReloadAttachmentCommandPwdiHandler : PwdiProjectCmdHandlerBase<Attachment>
    {
        public ReloadAttachmentCommandPwdiHandler()
            : base(CommandId.Reload)
        {
        }

        /// <summary>
        /// Always true, so the wrapped reload command always runs before Ended.
        /// </summary>
        public override bool WillStart(Attachment attachment)
        {
            return true;
        }

        public override void Ended(Attachment attachment)
        {
            // A detached attachment is looked up on the project document: first its master item by
            // id, then the attachment with the same id on that item. It is replaced only when that
            // copy has a project item.
            if (attachment.ProjectItem == null)
            {
                var masterItem = Application.Instance.ProjectDocument.Project.ItemsFlat.FirstOrDefault(it => it.Id == attachment.MasterObject.Id);
                var docAttachment = masterItem == null ? null : masterItem.Attachments.FirstOrDefault(at => at.Id == attachment.Id);
                if (docAttachment != null && docAttachment.ProjectItem != null)
                {
                    attachment = docAttachment;
                }
            }

            if (Application.Instance.UIApp.ActiveUIDocument == null) { return; }
            // Without a project item there is nothing to match against the document's references,
            // so nothing is reloaded.
            if (attachment.ProjectItem == null) { return; }
            var referencesToReloadWithMgdLinks = new List<Attachment>();
            ReloadReference(Application.Instance.UIApp.ActiveUIDocument.Document, attachment, ref referencesToReloadWithMgdLinks);

            if (referencesToReloadWithMgdLinks.Any())
            {
                Ump.Provider.MsgBox(string.Format(LocalizedStrings.RefDocumentsCannotReload, referencesToReloadWithMgdLinks.Select(r => r.Name).Aggregate((a, b) => a + "\n" + b)),
                                    LocalizedStrings.ReloadLinks, MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        public override bool? CanExecute(Attachment attach)
        {
            // Only needs an attachment and an open document; the project item is checked later in
            // Ended.
            return attach != null && Application.Instance.UIApp.ActiveUIDocument != null;
        }

        /// <summary>
        /// Errors are reported here, per attachment: the log entry is written before the message
        /// box. The list passed in only collects attachments whose link element was found but not
        /// reloaded. A failed Revit or CAD link therefore gets its own warning and also appears in
        /// the caller's summary. A reference that cannot be found returns early, with no message
        /// and no list entry.
        /// </summary>
        public static void ReloadReference(Document doc, Attachment attachment, ref List<Attachment> referenceToReloadWithMgdLinks)
        {
            // One transaction is shared by whichever branch runs. Each branch starts it and then
            // commits or rolls it back itself, and the check after the try rolls back one that an
            // exception left open.
            Transaction pTrans = new Transaction(doc, "RefUpdate");
            Element existingElement = null;
            // Both texts stay empty on success; only non-empty ones are logged or shown at the
            // end.
            var msgBoxErrorText = "";
            var logErrorText = "";
            try
            {
                var project = attachment.ProjectItem.ParentFolder.Project;
                // The first match is by project item id.
                var reference = ReferenceUtils.GetReferencesForProject(doc, project).FirstOrDefault(r => r.ProjectItem.Id == attachment.ProjectItem.Id);
                // Now if not found, revit tags might have changed. Search all references for version
                if (reference == null)
                {
                    // The fallback matches on the document's actual version repository id; when
                    // that fails too, the method returns before any transaction has started.
                    reference = ReferenceUtils.GetReferencesForProject(doc, project).FirstOrDefault(r => r.ProjectItem.Document.ActualVersionRepositoryId == attachment.ProjectItem.Document.ActualVersionRepositoryId);
                    if (reference == null)
                    {
                        return;
                    }
                }

                // The extension comes from the original name, or from the file name when the
                // original name gives none.
                var extension = RevitUtils.TryToLower(Path.GetExtension(reference.ProjectItem.Document.OriginalName));
                if (string.IsNullOrEmpty(extension))
                {
                    extension = RevitUtils.TryToLower(Path.GetExtension(reference.ProjectItem.Document.FileName));
                }
                // The mapped path is fetched only when an extension was found; otherwise it stays
                // empty.
                var mappedPath = ""; if (extension != null)
                {
                    bool isAccessible;
                    mappedPath = Application.Instance.ProjectDocument.GetMappedPath(reference.ProjectItem, true, out isAccessible);
                }

                // Tag holds the ElementId of the link type in this document. A Tag of another type
                // throws here and lands in the generic catch branch.
                existingElement = doc.GetElement((ElementId)reference.Tag);
                // Starts true so that an element of none of the three kinds below, or a null
                // element, is not counted as a failure.
                bool dynapiSuccess = true;
                if (existingElement is RevitLinkType)
                {
                    var link = existingElement as RevitLinkType;
                    // The extension is searched for inside one concatenated string, so ".ifc",
                    // ".ifczip" and ".ifcxml" all match.
                    if (extension != null && ".ifc.ifczip.ifcxml".Contains(extension))
                    {
                        dynapiSuccess = PwdiProjectBrowserCommand.ExecuteInCommandContext(delegate ()
                                                                                                {
                                                                                                    // The converted file is the mapped path with ".rvt"
                                                                                                    // appended, e.g. "C:\w\site.ifc" becomes
                                                                                                    // "C:\w\site.ifc.rvt". An existing copy is deleted
                                                                                                    // first, and a failed delete is ignored.
                                                                                                    var ifcCopyFile = mappedPath + ".rvt";
                                                                                                    if (File.Exists(ifcCopyFile))
                                                                                                    {
                                                                                                        try
                                                                                                        {
                                                                                                            File.Delete(ifcCopyFile);
                                                                                                        }
                                                                                                        catch { }
                                                                                                    }
                                                                                                    pTrans.Start();
                                                                                                    // The IFC update runs inside the transaction; on
                                                                                                    // failure it is rolled back and the messages are
                                                                                                    // set, and the false result skips the Load below.
                                                                                                    if (!link.UpdateFromIFC(doc, mappedPath, mappedPath + ".rvt", true))
                                                                                                    {
                                                                                                        pTrans.RollBack();
                                                                                                        msgBoxErrorText = string.Format(LocalizedStrings.CannotReload, attachment.Name);
                                                                                                        logErrorText = string.Format(LocalizedStrings.CannotReload, attachment.Name);
                                                                                                        return false;
                                                                                                    }
                                                                                                    else
                                                                                                        pTrans.Commit();
                                                                                                    return true;
                                                                                                });
                    }

                    // Load runs after a successful IFC update, or directly for non-IFC Revit
                    // links, outside the shared transaction.
                    if (dynapiSuccess)
                    {
                        var result = link.Load();
                        // On a failed load code, the code's name is appended to the log text but
                        // not to the box text.
                        if (!LinkLoadResult.IsCodeSuccess(result.LoadResult))
                        {
                            msgBoxErrorText = string.Format(LocalizedStrings.CannotReload, attachment.Name);
                            logErrorText = string.Format(LocalizedStrings.CannotReload, attachment.Name) + " " + result.LoadResult.ToString();
                            dynapiSuccess = false;
                        }
                    }
                }

                if (existingElement is CADLinkType)
                {
                    var link = existingElement as CADLinkType;
                    // CAD links follow the same pattern: reload inside the transaction, roll back
                    // and record messages when the load code is not a success.
                    dynapiSuccess = PwdiProjectBrowserCommand.ExecuteInCommandContext(delegate ()
                                                                                    {
                                                                                        pTrans.Start();
                                                                                        var result = link.Reload();
                                                                                        if (!LinkLoadResult.IsCodeSuccess(result.LoadResult))
                                                                                        {
                                                                                            pTrans.RollBack();
                                                                                            msgBoxErrorText = string.Format(LocalizedStrings.CannotReload, attachment.Name);
                                                                                            logErrorText = string.Format(LocalizedStrings.CannotReload, attachment.Name) + " " + result.LoadResult.ToString();
                                                                                            return false;
                                                                                        }
                                                                                        pTrans.Commit();
                                                                                        return true;
                                                                                    }
                                                                                    );
                }

                if (existingElement is ImageType)
                {
                    var imageLink = existingElement as ImageType;
                    dynapiSuccess = PwdiProjectBrowserCommand.ExecuteInCommandContext(delegate ()
                                                                                            {
                                                                                                // CanReload is looked up by reflection. When it is
                                                                                                // absent, the reload is attempted; when it returns
                                                                                                // false, the delegate fails without setting any
                                                                                                // message text, so the image only reaches the
                                                                                                // caller's list.
                                                                                                var method = imageLink.GetType().GetMethod("CanReload");
                                                                                                if (method == null || (bool)method.Invoke(imageLink, null))
                                                                                                {
                                                                                                    pTrans.Start();
                                                                                                    imageLink.Reload();
                                                                                                    pTrans.Commit();
                                                                                                    return true;
                                                                                                }
                                                                                                return false;
                                                                                            });
                }

                // Any found link whose reload failed goes into the caller's list for the summary
                // warning.
                if (existingElement != null && !dynapiSuccess)
                {
                    referenceToReloadWithMgdLinks.Add(attachment);
                }
            }
            catch (Exception ex)
            {
                // A cancelled load is not counted as a failure; every other exception is, once the
                // element was found.
                if (existingElement != null && !(ex is Autodesk.Revit.Exceptions.OperationCanceledException))
                {
                    referenceToReloadWithMgdLinks.Add(attachment);
                }

                // For a cancellation, the log text is the quoted name followed by the exception
                // message appended below. Other kinds keep any earlier log text and add the
                // message.
                if (ex is Autodesk.Revit.Exceptions.OperationCanceledException)
                {
                    msgBoxErrorText = LocalizedStrings.LinkLoadCanceled;
                    logErrorText = "'" + attachment.Name + "' ";
                }
                else if (ex is ForbiddenForDynamicUpdateException)
                {
                    msgBoxErrorText = string.Format(LocalizedStrings.LinkForbidden, attachment.Name);
                }
                else if (ex is FileAccessException)
                {
                    msgBoxErrorText = string.Format(LocalizedStrings.NoModelAccess, attachment.Name);
                }
                else if (ex is Autodesk.Revit.Exceptions.InvalidOperationException)
                {
                    msgBoxErrorText = string.Format(LocalizedStrings.CannotReload, attachment.Name);
                }
                else
                {
                    msgBoxErrorText = string.Format(LocalizedStrings.CannotReload, attachment.Name);
                    // Only exception kinds not listed above write their stack trace to the error
                    // log.
                    Ump.Provider.WriteError(ex.StackTrace, false);
                }

                logErrorText += ex.Message;

                // Revit error message likes sometimes to display standard names, so let's make it prettier
                logErrorText = Regex.Replace(logErrorText, "\"this RevitLinkType\"", "'" + attachment.Name + "'", RegexOptions.IgnoreCase);
                // The quoted form is replaced first so its quotes do not survive, e.g. Cannot load
                // "this RevitLinkType" becomes Cannot load 'Wall Model'.
                logErrorText = Regex.Replace(logErrorText, "this RevitLinkType", "'" + attachment.Name + "'", RegexOptions.IgnoreCase);
                logErrorText = Regex.Replace(logErrorText, "\"this CADLinkType\"", "'" + attachment.Name + "'", RegexOptions.IgnoreCase);
                logErrorText = Regex.Replace(logErrorText, "this CADLinkType", "'" + attachment.Name + "'", RegexOptions.IgnoreCase);
            }

            // Rolls back a transaction that an exception interrupted between Start and Commit or
            // RollBack.
            if (pTrans.HasStarted() && !pTrans.HasEnded())
            {
                pTrans.RollBack();
            }

            // The log entry is written before the message box is shown.
            if (!string.IsNullOrEmpty(logErrorText))
            {
                Ump.Provider.WriteError(logErrorText, true);
            }

            if (!string.IsNullOrEmpty(msgBoxErrorText))
            {
                Ump.Provider.MsgBox(msgBoxErrorText, LocalizedStrings.ReloadLinks, MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }
    }
}
