using System.Windows.Forms;

namespace PWRevitIntegr
{
  /// <summary>
  /// Command Document Properties
  /// </summary>
  public partial class DocProperties : Autodesk.Revit.UI.IExternalCommand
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
      DS.Logger.WriteTrace("CMD STARTED: DocProperties");

      if (RevitPlugin.Instance.CommandInProgress)
      {
        // another command is already in progress
        DS.Logger.WriteTrace("CMD ENDED: DocProperties");
        return Autodesk.Revit.UI.Result.Succeeded;
      }

      // mark beginning of command execution
      RevitPlugin.Instance.CommandInProgress = true;

      DS.DsDocument dsDoc = Utils.GetActiveDsDocument();
      if (null == dsDoc)
      {
        // not Team System document
        // inform the user
        System.Windows.Forms.MessageBox.Show(RevitPlugin.Instance.GetAppWindow(), DS.LocalizedStrings.NotPWDocumentWarning, DS.LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning);

        DS.Logger.WriteTrace("CMD ENDED: DocProperties");

        // mark command execution is finished
        RevitPlugin.Instance.CommandInProgress = false;

        return Autodesk.Revit.UI.Result.Succeeded;
      }

      if (dsDoc.IsRemote)
      {
        // show remote central file properties
        dsDoc.ShowProperties();
      }
      else
      {
        if (DS.DocType.LocalCopy == dsDoc.DocType && null != dsDoc.CentralFile)
        {
          // show properties of the linked remote central file
          dsDoc.CentralFile.ShowProperties();
        }
      }


      DS.Logger.WriteTrace("CMD ENDED: DocProperties");

      // mark command execution is finished
      RevitPlugin.Instance.CommandInProgress = false;

      return Autodesk.Revit.UI.Result.Succeeded;
    }
    #endregion
  }
}
