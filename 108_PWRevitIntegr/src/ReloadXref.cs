using System.Windows.Forms;

namespace PWRevitIntegr
{
  /// <summary>
  /// Command external ReloadXref
  /// </summary>
  public partial class ReloadXref : Autodesk.Revit.UI.IExternalCommand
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
      DS.Logger.WriteTrace("CMD STARTED: ReloadXref");

      if (RevitPlugin.Instance.CommandInProgress)
      {
        // another command is already in progress 
        DS.Logger.WriteTrace("CMD ENDED: ReloadXref");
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

        DS.Logger.WriteTrace("CMD ENDED: ReloadXref");

        // mark command execution is finished
        RevitPlugin.Instance.CommandInProgress = false;

        return Autodesk.Revit.UI.Result.Succeeded;
      }

      try
      {
        if ((dsDoc.IsRemote) && (DS.DocType.RVTLink != dsDoc.DocType))
        {
          RevitPlugin.Instance.OnReferenceChanged(dsDoc, false, new System.Collections.Generic.List<string>(), null);
        }
        else
        {
          if (DS.DocType.LocalCopy == dsDoc.DocType)
          {
            RevitPlugin.Instance.OnReferenceChanged(dsDoc.CentralFile, false, new System.Collections.Generic.List<string>(), dsDoc);
          }
        }
      }
      finally
      {
        DS.Logger.WriteTrace("CMD ENDED: ReloadXref");

        // mark command execution is finished
        RevitPlugin.Instance.CommandInProgress = false;
      }

      return Autodesk.Revit.UI.Result.Succeeded;
    }
    #endregion

  }
}
