/*
 * Associates the active Revit document with the project currently loaded in the application.
 * WillStart runs a chain of checks: the project must be the loaded one, a non-family document must
 * be open, association must be possible, and the document must not already point to this project.
 * Only then does it write the association inside a browser command context. CanExecute repeats the
 * document checks and also rules out read-only files.
 */
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using ProjectWise.Integrations.Common.Utils;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Messages;
using SolriLia;
using ProjectPlugin.CommandHandlers;
using ProjectPlugin.Utils;
using System.Windows;
using ProjectPlugin;

namespace ProjectPlugin.ProjectCmdHandlers
{
   public class AssociateCommandPwdiHandler : PwdiProjectCmdHandlerBase<Project>
   {
      public AssociateCommandPwdiHandler() : base(CommandId.Associate)
      {
      }

      public override bool WillStart(Project p)
      {
         using (new ScopesLogger())
         {
            // Only the project held by the application's current project document can be
            // associated, so a command raised for any other Project instance is ignored without a
            // message.
            if (p != Application.Instance.ProjectDocument.Project)
               return false;

            if (Application.Instance.UIApp.ActiveUIDocument == null || Application.Instance.UIApp.ActiveUIDocument.Document == null)
            {
               Ump.Provider.MsgBox(LocalizedStrings.AssociateCommandPwdiHandler_WillStart_No_document_is_opened, LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Project_association, MessageBoxButton.OK, MessageBoxImage.Error);
               return false;
            }

            if (Application.Instance.UIApp.ActiveUIDocument.Document.IsFamilyDocument)
            {
               Ump.Provider.MsgBox(LocalizedStrings.FamilyCannotBeAssociatedToProject, LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Project_association, MessageBoxButton.OK, MessageBoxImage.Error);
               return false;
            }

            // Passes false as the second argument; this check shows no message of its own here, so
            // a refusal simply ends the command.
            if (!RevitUtils.IsAssociateToProjectPossible(Application.Instance.UIApp.ActiveUIDocument.Document, false))
               return false;

            var associatedId = RevitUtils.GetAssociatedProject(Application.Instance.UIApp.ActiveUIDocument.Document);
            // A document already associated with a different project falls through and is
            // re-associated. For example, a stored id whose Odmaid differs from the loaded
            // project's Odmaid skips the information box and reaches SetAssociatedProject.
            if (!string.IsNullOrEmpty(associatedId))
            {
               if (new ProjectId(associatedId).Odmaid == Application.Instance.ProjectDocument.Odmaid)
               {
                  Ump.Provider.MsgBox(LocalizedStrings.AssociateCommandPwdiHandler_Document_Already_Associated, LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Project_association, MessageBoxButton.OK, MessageBoxImage.Information);
                  return false;
               }
            }

            // The lambda returns true to the command context on both success and failure.
            // WillStart itself still returns false below, whichever way the association went.
            PwdiProjectBrowserCommand.ExecuteInCommandContext(() =>
            {
               if (RevitUtils.SetAssociatedProject(Application.Instance.UIApp.ActiveUIDocument.Document, new ProjectId(Application.Instance.ProjectDocument).Id))
               {
                  // The new association is stored in the open model, so the user is told to
                  // synchronise a workshared model, or to save any other model, for it to persist.
                  Ump.Provider.MsgBox( Application.Instance.UIApp.ActiveUIDocument.Document.IsWorkshared ? LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Document_should_be_synchronised_to_keep_association : LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Document_should_be_saved_to_keep_association, LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Project_association, MessageBoxButton.OK, MessageBoxImage.Information);
               }
               else
               {
                  Ump.Provider.MsgBox(LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Association_is_failed, LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Project_association, MessageBoxButton.OK, MessageBoxImage.Error);
               }
               return true;
            });
            return false;
         }
      }

      public override bool? CanExecute(Project obj)
      {
         // Read-only files are rejected here but not in WillStart, so the command can be disabled
         // before WillStart is ever reached.
         return Application.Instance.UIApp.ActiveUIDocument != null &&
                Application.Instance.UIApp.ActiveUIDocument.Document != null && !Application.Instance.UIApp.ActiveUIDocument.Document.IsFamilyDocument
                && !Application.Instance.UIApp.ActiveUIDocument.Document.IsReadOnlyFile;
      }
   }
}
