/*
 * Reloads the Revit link for one attachment in the active document. Ended first replaces a
 * detached attachment with the same-id attachment found in the project tree, then calls
 * ReloadReference. The reload-all handler also calls ReloadReference. That method finds the
 * document reference that matches the attachment, rebuilds the .rvt for IFC sources inside a
 * transaction, and loads the link. Failures go to the error log, to a message box and to the
 * caller's list.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Linq.Expressions;
using System.Text.RegularExpressions;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.UI;
using ZalteRen;
using ZalteRenPresentation;
using ZalteRenPresentation.Messages;
using ProjectPlugin.CommandHandlers;
using ProjectPlugin.Utils;

namespace ProjectPlugin.ProjectCmdHandlers
{
  public class ReloadAttachmentCommandGarlavelHandler : ZalteRenCmdHandlerBase<Attachment>
  {

    public ReloadAttachmentCommandGarlavelHandler()
      : base(CommandId.CmdReloadAttachment)
    {
    }

    public override bool WillStart(Attachment attachment)
    {
      return true;
    }

    public override void Ended(Attachment attachment)
    {
      if (null == attachment.ProjectItem)
      {
        // An attachment without a ProjectItem is looked up again: its master object is found in
        // the flat item list, and the attachment with the same id is taken from it.
        ProjectItem masterItem = Application.Instance.ProjectDocument.Project.ItemsFlat.FirstOrDefault(it => it.Id == attachment.MasterObject.Id);
        Attachment docAttachment = null == masterItem ? null : masterItem.Attachments.FirstOrDefault(at => at.Id == attachment.Id);
        // The original is replaced only when the found copy has a ProjectItem; otherwise the check
        // below returns with no action.
        if (null != docAttachment && docAttachment.ProjectItem != null)
          attachment = docAttachment;
      }
      if (null == Application.Instance.UIApp.ActiveUIDocument)
        return;
      if (null == attachment.ProjectItem)
        return;
      List<Attachment> referenceToReloadWithMgdLinks = new List<Attachment>();
      ReloadReference(Application.Instance.UIApp.ActiveUIDocument.Document, attachment, ref referenceToReloadWithMgdLinks);
      if (referenceToReloadWithMgdLinks.Any())
        Ump.Provider.MsgBox(string.Format(LocalizedStrings.RefDocumentsCannotReload, referenceToReloadWithMgdLinks.Select(r => r.Name).Aggregate((a,b)=>a + "\n" + b)), LocalizedStrings.ReloadLinks, MessageBoxButton.OK, MessageBoxImage.Exclamation);
    }

      /// <summary>
      /// Requires only a non-null attachment and an active UI document; whether the attachment has
      /// a ProjectItem is checked later, in Ended.
      /// </summary>
      public override bool? CanExecute(Attachment attach)
    {
      if (attach != null && Application.Instance.UIApp.ActiveUIDocument != null)
        return true;
      else
        return false;
    }

    /// <summary>
    /// Adds the attachment to referenceToReloadWithMgdLinks when a link element was found but could
    /// not be reloaded. Each error path records log and message text, and the steps after the
    /// try-catch roll back any open transaction, log the text and show it.
    /// </summary>
    public static void ReloadReference(Document doc, Attachment attachment, ref List<Attachment> referenceToReloadWithMgdLinks)
    {
      // The transaction is only started inside the IFC action; the cleanup after the catch rolls
      // it back if it is still open.
      Transaction pTrans = new Transaction(doc, "RefUpdate");
      Element pElementRef = null;
      string msgBoxErrorText = "";
      string logErrorText = "";
      try
      {
        Project project = attachment.ProjectItem.ParentFolder.Project;
        // Matches first by project item id, then by ActualVersionRepositoryId, so a reference to
        // another item with the same document is still found.
        Attachment attach = ReferenceUtils.GetReferencesForProject(doc, project)
          .FirstOrDefault(r => r.ProjectItem.Id == attachment.ProjectItem.Id);
        if (null == attach)
        {
          attach = ReferenceUtils.GetReferencesForProject(doc, project)
            .FirstOrDefault(r => r.ProjectItem.Document.ActualVersionRepositoryId ==
                attachment.ProjectItem.Document.ActualVersionRepositoryId);
          // When no reference matches, the method returns with no message and nothing added to the
          // list.
          if (null == attach)
            return;
        }
        // The extension comes from OriginalName, or from FileName when that is empty, and is
        // lower-cased by RevitUtils.TryToLower.
        string ext = RevitUtils.TryToLower(System.IO.Path.GetExtension(attach.ProjectItem.Document.OriginalName));
        if (string.IsNullOrEmpty(ext))
          ext = RevitUtils.TryToLower(System.IO.Path.GetExtension(attach.ProjectItem.Document.FileName));

        string mappedPath = "";
        // The mapped path is only looked up when there is an extension; otherwise it stays empty.
        if (null != ext)
        {
          bool isLocalHere;
          mappedPath = Application.Instance.ProjectDocument.GetMappedPath(attach.ProjectItem, true, out isLocalHere);
        }

        // attach.Tag holds the ElementId of the link's type element in this document.
        pElementRef = doc.GetElement((ElementId)attach.Tag);
        bool success = true;
        // Only RevitLinkType elements are reloaded; any other element falls through with no action
        // and no error.
        if (pElementRef is RevitLinkType)
        {
          ZalteRenBrowserCommand.ActionToExecuteInCommand action = null;
          RevitLinkType link = (RevitLinkType)pElementRef;
          // A substring test: ".ifc" or ".ifcxml" is found inside the concatenated string.
          if (ext != null && ".ifc.ifczip.ifcxml".Contains(ext))
          {
            action = () =>
            {
              // The target is the mapped path plus ".rvt", so "model.ifc" becomes "model.ifc.rvt";
              // an existing copy is deleted first, and delete errors are ignored.
              string mappedPathRvt = mappedPath + ".rvt";
              if (File.Exists(mappedPathRvt))
              {
                try
                {
                  System.IO.File.Delete(mappedPathRvt);
                }
                catch { }
              }

              pTrans.Start();
              // If UpdateFromIFC returns false, the transaction is rolled back, the error text is
              // set, and the action returns false.
              if (!link.UpdateFromIFC(doc, mappedPath, mappedPath + ".rvt", true))
              {
                pTrans.RollBack();
                msgBoxErrorText = string.Format(LocalizedStrings.CannotReload, attachment.Name);
                logErrorText = string.Format(LocalizedStrings.CannotReload, attachment.Name);
                return false;
              }
              else
              {
                pTrans.Commit();
                return true;
              }
            };
            // success takes the bool returned by ExecuteInCommandContext, so link.Load is skipped
            // when the IFC step fails.
            success = ZalteRenBrowserCommand.ExecuteInCommandContext(action);
          }
          if (success)
          {
            RevitLinkLoadResult loadResult = link.Load();
            if (!RevitLinkLoadResult.IsCodeSuccess(loadResult.LoadResult))
            {
              msgBoxErrorText = string.Format(LocalizedStrings.CannotReload, attachment.Name);
              // The log text also gets the load result code's name, while the message shows only
              // the attachment name.
              logErrorText = string.Format(LocalizedStrings.CannotReload, attachment.Name) + " " + loadResult.LoadResult.ToString();
              success = false;
            }
          }
          // pElementRef is always non-null in this branch, so every failure here adds the
          // attachment to the caller's list.
          if ((pElementRef != null) && !success)
            referenceToReloadWithMgdLinks.Add(attachment);
        }
      }
      catch (Exception ex)
      {
        // A cancellation is never added to the list; other exceptions are added only if the link
        // element was already fetched.
        if (pElementRef != null)
          if (!(ex is Autodesk.Revit.Exceptions.OperationCanceledException))
            referenceToReloadWithMgdLinks.Add(attachment);
        // The exception type selects the message; only types not listed here also write the stack
        // trace.
        if (ex is Autodesk.Revit.Exceptions.OperationCanceledException)
        {
          msgBoxErrorText = LocalizedStrings.LinkLoadCanceled;
          // For a cancellation, the log text starts with the quoted attachment name, and
          // ex.Message is then appended.
          logErrorText = "'" + attachment.Name + "' ";
        }
        else if (ex is ForbiddenForDynamicUpdateException)
        {
          msgBoxErrorText = string.Format(LocalizedStrings.LinkForbidden, attachment.Name);
        }
        else if (ex is Autodesk.Revit.Exceptions.FileAccessException)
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
          Ump.Provider.WriteError(ex.StackTrace, false);
        }
        logErrorText += ex.Message;
        // Revit's "this RevitLinkType" or "this CADLinkType" phrasing is replaced, ignoring case,
        // by the quoted attachment name. The quoted forms are replaced first so their quotes go
        // too: "this RevitLinkType" is invalid becomes 'A' is invalid.
        logErrorText = Regex.Replace(logErrorText, "\"this RevitLinkType\"", "'" + attachment.Name + "'", RegexOptions.IgnoreCase);
        logErrorText = Regex.Replace(logErrorText, "this RevitLinkType", "'" + attachment.Name + "'", RegexOptions.IgnoreCase);
        logErrorText = Regex.Replace(logErrorText, "\"this CADLinkType\"", "'" + attachment.Name + "'", RegexOptions.IgnoreCase);
        logErrorText = Regex.Replace(logErrorText, "this CADLinkType", "'" + attachment.Name + "'", RegexOptions.IgnoreCase);
      }
      // Covers an exception thrown between Start and Commit/RollBack, which would otherwise leave
      // the transaction open.
      if (pTrans.HasStarted() && !pTrans.HasEnded())
        pTrans.RollBack();
      // When a reference is missing or the load succeeds, both texts stay empty and nothing is
      // logged or shown.
      if (!string.IsNullOrEmpty(logErrorText))
        Ump.Provider.WriteError(logErrorText, true);
      if (!string.IsNullOrEmpty(msgBoxErrorText))
        Ump.Provider.MsgBox(msgBoxErrorText, LocalizedStrings.ReloadLinks, MessageBoxButton.OK, MessageBoxImage.Exclamation);
    }
  }

}
