/*
 * Runs the Document Properties command from the central file dropdown. It first checks the shared
 * RevitPlugin.Instance.CommandInProgress flag so it cannot run while another command does. It then
 * finds the managed document for the active Revit document and opens the properties of that
 * document or, for a local copy, of its central file. The command reports Succeeded to Revit on
 * every return.
 */
using System.Windows.Forms;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;

namespace PWRevitIntegr
{
    [Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)]
    [Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual)]
    /// <summary>
    /// Command handler for Document Properties command from Central file
    /// dropdown button
    /// </summary>
    public class DocProperties : IExternalCommand
    {
        public DocProperties() {}

        #region IExternalCommand Members

        virtual public Result Execute(ExternalCommandData pCommandData,
            ref string pMessage, ElementSet pElements)
        {
            DocumentStorage.Logger.WriteTrace("CMD STARTED: DocProperties");
            // While another command owns the flag, this returns at once without touching it, so
            // that command still clears it itself.
            if (RevitPlugin.Instance.CommandInProgress)
            {
                DocumentStorage.Logger.WriteTrace("CMD ENDED: DocProperties");
                return Result.Succeeded;
            }
            RevitPlugin.Instance.CommandInProgress = true;
            DocumentStorage.DsDocument ds = Utils.GetActiveDsDocument();
            // A null result means the active document is not managed. This early return must clear
            // the flag itself because it skips the common ending.
            if (null == ds)
            {
                MessageBox.Show(
                    RevitPlugin.Instance.GetAppWindow(), DocumentStorage.LocalizedStrings.NotPWDocumentWarning,
                    DocumentStorage.LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                DocumentStorage.Logger.WriteTrace("CMD ENDED: DocProperties");
                RevitPlugin.Instance.CommandInProgress = false;
                return Result.Succeeded;
            }
            if (ds.IsRemote)
            {
                ds.ShowProperties();
            }
            else if (DocumentStorage.DocType.LocalFile == ds.DocType && null != ds.CentralFile)
            {
                // A local copy shows its central file's properties. A local copy with no central
                // file, or any other non-remote type, shows nothing but still succeeds.
                ds.CentralFile.ShowProperties();
            }
            DocumentStorage.Logger.WriteTrace("CMD ENDED: DocProperties");
            RevitPlugin.Instance.CommandInProgress = false;
            return Result.Succeeded;
        }

        #endregion
    }
}
