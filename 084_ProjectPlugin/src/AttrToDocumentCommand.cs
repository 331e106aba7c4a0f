/*
 * Revit external command that writes project attributes into the active Revit document. It
 * resolves the active document to a project item with errors hidden, no check-out and no forced
 * initialization. It goes on only when that item's parent folder has the Documents role; otherwise
 * it reports an error. Every path returns Succeeded.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using ProjectPlugin.Utils;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Messages;

namespace ProjectPlugin
{
    [Regeneration( RegenerationOption.Manual ), Journaling( JournalingMode.NoCommandData ), Transaction( TransactionMode.Manual )]
    public class AttrToDocumentCommand : IExternalCommand
    {
        public Result Execute( ExternalCommandData commandData, ref string message, ElementSet elements )
        {
            using ( new ScopesLogger() )
            {
                // With no open document there is nothing to update, so the command exits without
                // any message.
                if ( Application.Instance.UIApp.ActiveUIDocument == null )
                    return Result.Succeeded;

                PwdiProject.ProjectItem currentDocAsProjectItem = RevitUtils.GetProjectItem( Application.Instance.UIApp.ActiveUIDocument.Document, errorsVisibleForUser: false, isCheckOut: false, forceInit: false );
                var doc = Application.Instance.ProjectDocument;

                if ( currentDocAsProjectItem == null || currentDocAsProjectItem.ParentFolder.FolderRole != PwdiProject.FolderRole.Documents )
                {
                    Ump.Provider.WriteError( LocalizedStrings.AttrToDocumentCommand_Execute_Cannot_update_this_document, true );
                    return Result.Succeeded;
                }

                RevitUtils.UpdateAttributes( Application.Instance.UIApp.ActiveUIDocument.Document, currentDocAsProjectItem, doc , true );

                return Result.Succeeded;
            }
        }
    }
}
