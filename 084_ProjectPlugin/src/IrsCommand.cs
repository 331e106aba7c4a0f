/*
 * Revit external command that toggles the dockable pane identified by IssuesListId. When a
 * document is open, it hides the pane if it is shown; otherwise it shows the pane and calls
 * SetupPanels. With no active document it does nothing, and it always returns Succeeded.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using PwdiProjectPresentation;

namespace ProjectPlugin
{
    [Regeneration( RegenerationOption.Manual ), Journaling( JournalingMode.NoCommandData ), Transaction( TransactionMode.Manual )]
    public class IrsCommand : IExternalCommand
    {
        public Result Execute( ExternalCommandData commandData, ref string message, ElementSet elements )
        {
            using ( new ScopesLogger() )
            {
                if ( Application.Instance.UIApp.ActiveUIDocument != null )
                {
                    var pane = Application.Instance.UIApp.GetDockablePane( Application.Instance.IssuesListId );
                    if ( pane.IsShown() )
                        pane.Hide();
                    else
                    {
                        pane.Show();
                        Application.Instance.SetupPanels();
                    }
                }

                return Result.Succeeded;
            }
        }
    }
}
