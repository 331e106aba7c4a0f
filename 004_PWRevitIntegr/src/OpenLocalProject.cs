/*
 * Opens a project from disk by invoking Revit's built-in project-open command handler by its
 * command name. It marks shared plugin state while doing so, and it does nothing while another
 * command holds CommandInProgress.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace PWRevitIntegr
{
    [Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)]
    [Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual)]
    /// <summary>
    /// Command handler for Open local project command
    /// dropdown button
    /// </summary>
    public class OpenLocalProject : IExternalCommand
    {
        public OpenLocalProject() { }

        #region IExternalCommand Members

        virtual public Result Execute(ExternalCommandData pCommandData,
            ref string pMessage, ElementSet pElements)
        {
            DocumentStorage.Logger.WriteTrace("CMD STARTED: OpenLocalProject");
            // A command already in progress makes this a no-op that leaves both flags as they are.
            if (RevitPlugin.Instance.CommandInProgress)
            {
                DocumentStorage.Logger.WriteTrace("CMD ENDED: OpenLocalProject");
                return Result.Succeeded;
            }
            RevitPlugin.Instance.CommandInProgress = true;
            // OpenFromDiskOrRecentListStarted is true only between this line and the line after
            // invokeCommandHandler. Plugin code that runs during that call sees the flag set, and
            // code that runs later sees it cleared.
            RevitPlugin.Instance.OpenFromDiskOrRecentListStarted = true;
            UIFrameworkServices.CommandHandlerService.invokeCommandHandler("ID_APPMENU_PROJECT_OPEN");
            RevitPlugin.Instance.OpenFromDiskOrRecentListStarted = false;
            DocumentStorage.Logger.WriteTrace("CMD ENDED: OpenLocalProject");
            RevitPlugin.Instance.CommandInProgress = false;
            return Result.Succeeded;
        }

        #endregion
    }
}
