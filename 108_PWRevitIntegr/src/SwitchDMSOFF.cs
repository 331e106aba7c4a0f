using System.Windows.Forms;

namespace PWRevitIntegr
{
  /// <summary>
  /// Command SwitchDMSOFF
  /// </summary>
  public partial class SwitchDMSOFF : Autodesk.Revit.UI.IExternalCommand
  {
    #region Public constructors
    #endregion

    #region Public methods

    /// <summary>
    /// Executes command
    /// </summary>
    /// <param name="pCommandData">Revit command data</param>
    /// <param name="pMessage">Message</param>
    /// <param name="pElements">Element set</param>
    /// <returns></returns>
    public virtual Autodesk.Revit.UI.Result Execute(Autodesk.Revit.UI.ExternalCommandData pCommandData, ref string pMessage, Autodesk.Revit.DB.ElementSet pElements)
    {
      DS.Logger.WriteTrace("CMD STARTED: SwitchDMSOFF");

      if (RevitPlugin.Instance.CommandInProgress)
      {
        // another command is already in progress
        DS.Logger.WriteTrace("CMD ENDED: SwitchDMSOFF");
        return Autodesk.Revit.UI.Result.Succeeded;
      }

      // mark beginning of command execution
      RevitPlugin.Instance.CommandInProgress = true;

      // change DMS OFF value in common properties of the application level storage
      if (!DS.DocStorage.Instance.GeneralDMSOFF)
      {
        // re-initialize app level storage
        DS.DocStorage.Instance.Uninitialize();
        DS.DocStorage.Instance.Initialize();

        // toggle integration state
        DS.DocStorage.Instance.IntegrationEnabled = (false == DS.DocStorage.Instance.IntegrationEnabled ? true : false);
       
        RevitUI.UpdateIntegrationState();
      }
      else
      {
        // DMSOFF is already set to true
        System.Windows.Forms.MessageBox.Show(RevitPlugin.Instance.GetAppWindow(), DS.LocalizedStrings.GeneralDMSOFFSetError, DS.LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
      }

      DS.Logger.WriteTrace("CMD ENDED: SwitchDMSOFF");

      // mark command execution is finished
      RevitPlugin.Instance.CommandInProgress = false;

      return Autodesk.Revit.UI.Result.Succeeded;
    }
    #endregion
  }
}
