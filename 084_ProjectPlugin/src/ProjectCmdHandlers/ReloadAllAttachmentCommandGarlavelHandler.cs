/*
 * Runs the reload-all-links command for an object that holds attachments. It starts only when
 * there is at least one attachment. When it ends with a project item and an active Revit document,
 * it hands each attachment that has a project item to
 * ReloadAttachmentCommandGarlavelHandler.ReloadReference. The attachments that could not be
 * reloaded go into one shared list, and their names are reported together in a single message.
 */
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using ZalteRen;
using ZalteRenPresentation;
using ZalteRenPresentation.Messages;
using ProjectPlugin.CommandHandlers;
using ProjectPlugin.Utils;

namespace ProjectPlugin.ProjectCmdHandlers
{
  public class ReloadAllAttachmentCommandGarlavelHandler : ZalteRenCmdHandlerBase<NamedWithAttachments>
  {

    public ReloadAllAttachmentCommandGarlavelHandler()
      : base(CommandId.CmdReloadAllAttachment)
    {
    }

    public override bool WillStart(NamedWithAttachments attachments)
    {
      // An empty attachment list means the command does not start.
      return attachments.Attachments.Any();
    }

    public override void Ended(NamedWithAttachments attachmentSource)
    {
      // Only ProjectItem sources are reloaded; any other kind of source ends with no action.
      if (attachmentSource is ProjectItem)
      {
        if (null == Application.Instance.UIApp.ActiveUIDocument)
          return;
        Document doc = Application.Instance.UIApp.ActiveUIDocument.Document;
        if (null == doc)
          return;
        // ReloadReference adds to this list instead of replacing it, so failures from every
        // attachment end up in one combined message.
        List<Attachment> referenceToReloadWithMgdLinks = new List<Attachment>();
        // Attachments without a ProjectItem are skipped, because ReloadReference reads
        // attachment.ProjectItem.ParentFolder.
        foreach (Attachment attachment in attachmentSource.Attachments.Where(a => a.ProjectItem != null))
          ReloadAttachmentCommandGarlavelHandler.ReloadReference(Application.Instance.UIApp.ActiveUIDocument.Document, attachment, ref referenceToReloadWithMgdLinks);
        // The Any check guards Aggregate, which throws on an empty sequence; names "A" and "B" are
        // joined as "A\nB".
        if (referenceToReloadWithMgdLinks.Any())
          Ump.Provider.MsgBox(string.Format(LocalizedStrings.RefDocumentsCannotReload, referenceToReloadWithMgdLinks.Select(r=>r.Name).Aggregate((a,b)=>a + "\n" + b)), LocalizedStrings.ReloadLinks, MessageBoxButton.OK, MessageBoxImage.Exclamation);
      }
    }

    public override bool? CanExecute(NamedWithAttachments attachmentSource)
    {
      // Unlike WillStart, this also accepts a null source or a null attachment collection and
      // returns false for them.
      return attachmentSource != null && attachmentSource.Attachments != null && attachmentSource.Attachments.Any();
    }
  }

}
