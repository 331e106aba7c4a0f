namespace PWRevitIntegr
{
  /// <summary>
  /// Command LocalProjectOpen
  /// </summary>
  public partial class OpenLocalProject : Autodesk.Revit.UI.IExternalCommand
  {
    #region Public constructors

    #endregion

    #region Public methods

    /// <summary>
    /// Execute
    /// </summary>
    /// <param name="pCommandData">Data</param>
    /// <param name="pMessage">Message</param>
    /// <param name="pElements">Elements</param>
    /// <returns>Result info</returns>
    public virtual Autodesk.Revit.UI.Result Execute(Autodesk.Revit.UI.ExternalCommandData pCommandData, ref string pMessage, Autodesk.Revit.DB.ElementSet pElements)
    {
      DS.Logger.WriteTrace("CMD STARTED: OpenLocalProject");

      if (RevitPlugin.Instance.CommandInProgress)
      {
        // another command is already in progress 
        DS.Logger.WriteTrace("CMD ENDED: OpenLocalProject");
        return Autodesk.Revit.UI.Result.Succeeded;
      }

      // mark beginning of command execution
      RevitPlugin.Instance.CommandInProgress = true;

      // mark that we start open local file
      // this information will be used in OnDocumentOpened event
      RevitPlugin.Instance.OpenFromDiskOrRecentListStarted = true;
      
      UIFrameworkServices.CommandHandlerService.invokeCommandHandler("ID_APPMENU_PROJECT_OPEN");

      // mark that opening is done
      RevitPlugin.Instance.OpenFromDiskOrRecentListStarted = false;

      DS.Logger.WriteTrace("CMD ENDED: OpenLocalProject");

      // mark command execution is finished
      RevitPlugin.Instance.CommandInProgress = false;

      return Autodesk.Revit.UI.Result.Succeeded;
    }
    #endregion
  }
}
