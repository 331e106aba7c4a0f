/*
 * Reloads every attachment of an item into the active Revit document after the wrapped reload-all
 * command has run. The command is enabled and started only when at least one attachment exists.
 * Each reload goes through ReloadAttachmentCommandPwdiHandler.ReloadReference, which adds failed
 * links to a shared list, and the failed names are then shown together in one warning.
 */
using Autodesk.Revit.DB;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Messages;
using ProjectPlugin.CommandHandlers;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace ProjectPlugin.ProjectCmdHandlers
{
    public class ReloadAllAttachmentCommandPwdiHandler : PwdiProjectCmdHandlerBase<NamedWithAttachments>
    {
        public ReloadAllAttachmentCommandPwdiHandler()
            : base(CommandId.ReloadAll)
        {
        }

        public override bool WillStart(NamedWithAttachments attachments)
        {
            return attachments.Attachments.Any();
        }

        public override void Ended(NamedWithAttachments attachmentSource)
        {
            // Only project items trigger the reload; any other attachment source ends without
            // doing anything.
            if (attachmentSource is ProjectItem)
            {
                if (Application.Instance.UIApp.ActiveUIDocument == null) { return; }
                var doc = Application.Instance.UIApp.ActiveUIDocument.Document;
                if (doc == null) { return; }
                var referencesToReloadWithMgdLinks = new List<Attachment>();
                // Attachments without a project item are skipped because ReloadReference reads
                // that item to find the matching reference.
                foreach (var attachment in attachmentSource.Attachments.Where(a => a.ProjectItem != null))
                {
                    ReloadAttachmentCommandPwdiHandler.ReloadReference(Application.Instance.UIApp.ActiveUIDocument.Document, attachment, ref referencesToReloadWithMgdLinks);
                }
                // Failed names are joined with newlines, e.g. "A" and "B" become "A\nB"; Aggregate
                // needs a non-empty list, which this check guarantees.
                if (referencesToReloadWithMgdLinks.Any())
                    Ump.Provider.MsgBox(string.Format(LocalizedStrings.RefDocumentsCannotReload, referencesToReloadWithMgdLinks.Select(r => r.Name).Aggregate((a, b) => a + "\n" + b)),
                                        LocalizedStrings.ReloadLinks, MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        public override bool? CanExecute(NamedWithAttachments attachmentSource)
        {
            return attachmentSource != null && attachmentSource.Attachments != null && attachmentSource.Attachments.Any();
        }
    }
}
