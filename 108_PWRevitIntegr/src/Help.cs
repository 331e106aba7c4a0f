namespace PWRevitIntegr
{
  /// <summary>
  /// Command Help
  /// </summary>
  public partial class Help : Autodesk.Revit.UI.IExternalCommand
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
      DS.Logger.WriteTrace("CMD STARTED: Help");

      if (RevitPlugin.Instance.CommandInProgress)
      {
        // another command is already in progress 
        DS.Logger.WriteTrace("CMD ENDED: Help");
        return Autodesk.Revit.UI.Result.Succeeded;
      }

      // mark beginning of command execution
      RevitPlugin.Instance.CommandInProgress = true;

      DS.DocStorage.Instance.ShowHelp(Constants.GeneralHelpTopicName);

      DS.Logger.WriteTrace("CMD ENDED: Help");

      // mark command execution is finished
      RevitPlugin.Instance.CommandInProgress = false;

      return Autodesk.Revit.UI.Result.Succeeded;
    }
    #endregion
  }
}
