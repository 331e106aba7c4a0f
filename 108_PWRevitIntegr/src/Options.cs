using System.Globalization;
using System.Threading;
using System.Windows.Forms;

namespace PWRevitIntegr
{
  /// <summary>
  /// Command Options
  /// </summary>
  public partial class Options : Autodesk.Revit.UI.IExternalCommand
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
    /// <returns>Execution result</returns>
    public virtual Autodesk.Revit.UI.Result Execute(Autodesk.Revit.UI.ExternalCommandData pCommandData, ref string pMessage, Autodesk.Revit.DB.ElementSet pElements)
    {
      DS.Logger.WriteTrace("CMD STARTED: Options");

      if (RevitPlugin.Instance.CommandInProgress)
      {
        // another command is already in progress
        DS.Logger.WriteTrace("CMD ENDED: Options");
        return Autodesk.Revit.UI.Result.Succeeded;
      }

      // mark beginning of command execution
      RevitPlugin.Instance.CommandInProgress = true;

      // ensure proper culture for the dialog
      CultureInfo prevControlsCulture = Thread.CurrentThread.CurrentUICulture;
      Thread.CurrentThread.CurrentUICulture = (CultureInfo)DS.DocStorage.Instance.PWCulture;

      // open the dialog
      DS.OptionsForm.ShowOptionsDialog();

      // restore previous controls culture
      Thread.CurrentThread.CurrentUICulture = prevControlsCulture;

      DS.Logger.WriteTrace("CMD ENDED: Options");

      // mark command execution is finished
      RevitPlugin.Instance.CommandInProgress = false;

      return Autodesk.Revit.UI.Result.Succeeded;
    }
    #endregion
  }
}
