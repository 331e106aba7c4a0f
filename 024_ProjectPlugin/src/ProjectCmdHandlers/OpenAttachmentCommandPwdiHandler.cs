/*
 * Adapts an attachment to the project-item open command. Each instance builds an
 * OpenCommandPwdiHandler with the same flags and hands it the attachment's ProjectItem, rejecting
 * attachments that have none.
 */
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Messages;
using SolriLia;
using ProjectPlugin.CommandHandlers;

namespace ProjectPlugin.ProjectCmdHandlers
{
   /// <summary>
   /// Opens the project item associated with an attachment.
   /// </summary>
   public class OpenAttachmentCommandPwdiHandler : PwdiProjectCmdHandlerBase<Attachment>
   {
      private readonly OpenCommandPwdiHandler _openHandler;

      /// <summary>
      /// The command id follows only readOnly. Unlike the inner handler, createLocalCopy does not
      /// switch this one to CreateLocalCopy.
      /// </summary>
      public OpenAttachmentCommandPwdiHandler(bool readOnly = false, bool createLocalCopy = false, bool eventContext = false) : base(readOnly ? CommandId.OpenReadOnly : CommandId.Open)
      {
         _openHandler = new OpenCommandPwdiHandler(readOnly, createLocalCopy, eventContext);
      }


      public override bool WillStart(Attachment attachment)
      {
         // A null item is stopped here because the inner WillStart reads itm.Id straight away.
         if (attachment.ProjectItem == null)
         {
            Ump.Provider.MsgBox(LocalizedStrings.InvalidItemError, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
            return false;
         }
         return _openHandler.WillStart(attachment.ProjectItem);
      }

      public override bool? CanExecute(Attachment attach)
      {
         return attach.ProjectItem != null;
      }

   }
}
