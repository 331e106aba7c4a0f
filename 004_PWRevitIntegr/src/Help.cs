/*
 * Shows the general help topic when the Help command is run. It is guarded by the same shared
 * CommandInProgress flag as the other dropdown commands.
 */
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;

namespace PWRevitIntegr
{
    [Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)]
    [Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual)]
    /// <summary>
    /// Command handler for Help command
    /// </summary>
    public class Help : IExternalCommand
    {
        public Help() { }

        #region IExternalCommand Members

        virtual public Result Execute(ExternalCommandData pCommandData,
            ref string pMessage, ElementSet pElements)
        {
            DocumentStorage.Logger.WriteTrace("CMD STARTED: Help");
            // If another command is in progress, this returns without changing the flag. Otherwise
            // the flag is set around the ShowHelp call and cleared after it, so a second command
            // started in between does nothing.
            if (RevitPlugin.Instance.CommandInProgress)
            {
                DocumentStorage.Logger.WriteTrace("CMD ENDED: Help");
                return Result.Succeeded;
            }
            RevitPlugin.Instance.CommandInProgress = true;
            DocumentStorage.DocStorage.Instance.ShowHelp(Constants.GeneralHelpTopicName);
            DocumentStorage.Logger.WriteTrace("CMD ENDED: Help");
            RevitPlugin.Instance.CommandInProgress = false;
            return Result.Succeeded;
        }

        #endregion
    }
}
