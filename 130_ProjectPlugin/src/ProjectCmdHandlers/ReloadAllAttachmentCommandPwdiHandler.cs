/*
 * Reloads every linked attachment of a project item in the active Revit document. Ended walks the
 * item's attachments that have a project item and passes each one to
 * ReloadAttachmentCommandPwdiHandler.ReloadReference with one shared list. It then reports every
 * attachment that could not be reloaded in a single message box. WillStart and CanExecute both
 * require the source to have attachments.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using ProjectPlugin.CommandHandlers;
using ProjectPlugin.Utils;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Messages;

namespace ProjectPlugin.ProjectCmdHandlers
{
    public class ReloadAllAttachmentCommandPwdiHandler : PwdiProjectCmdHandlerBase<NamedWithAttachments>
    {
        public ReloadAllAttachmentCommandPwdiHandler() : base(CommandId.ReloadAllAttachment)
        {
        }

        public override bool WillStart(NamedWithAttachments attachments)
        {
            // Unlike CanExecute, this reads Attachments directly, so the source and its collection
            // must not be null.
            return attachments.Attachments.Any();
        }

        public override void Ended(NamedWithAttachments attachmentSource)
        {
            // Only project items are reloaded; any other attachment source ends with no action.
            if (attachmentSource is ProjectItem)
            {
                if (null == Application.Instance.UIApp.ActiveUIDocument)
                    return;
                var doc = Application.Instance.UIApp.ActiveUIDocument.Document;
                if (null == doc)
                    return;
                var referenceToReloadWithMgdLinks = new List<Attachment>();
                foreach (var attachment in attachmentSource.Attachments.Where(a => a.ProjectItem != null))
                    ReloadAttachmentCommandPwdiHandler.ReloadReference(Application.Instance.UIApp.ActiveUIDocument.Document, attachment, ref referenceToReloadWithMgdLinks);
                // Aggregate needs at least one element, which the Any check guarantees; with names
                // A and B the message receives A, a newline, then B.
                if (referenceToReloadWithMgdLinks.Any())
                    Ump.Provider.MsgBox(String.Format(LocalizedStrings.RefDocumentsCannotReload, referenceToReloadWithMgdLinks.Select(r => r.Name).Aggregate((a, b) => a + "\n" + b)), 
                        LocalizedStrings.ReloadLinks, MessageBoxButton.OK, MessageBoxImage.Exclamation);
            }
        }

        public override bool? CanExecute(NamedWithAttachments attachmentSource)
        {
            return attachmentSource != null && attachmentSource.Attachments != null && attachmentSource.Attachments.Any();
        }
    }
}
