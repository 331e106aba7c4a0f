/*
 * Handles the Reload Xref command from the central file dropdown. After the shared
 * CommandInProgress guard, it looks up the managed document. It then asks
 * RevitPlugin.Instance.OnReferenceChanged to refresh references, either for that document or, for
 * a local copy, for its central file.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;

namespace PWRevitIntegr
{
    [Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)]
    [Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual)]
    /// <summary>
    /// Command handler for Reload Xref command for Central file
    /// dropdown button
    /// </summary>
    public class ReloadXref : IExternalCommand
    {
        public ReloadXref() { }

        #region IExternalCommand Members

        virtual public Result Execute(ExternalCommandData pCommandData,
            ref string pMessage, ElementSet pElements)
        {
            DocumentStorage.Logger.WriteTrace("CMD STARTED: ReloadXref");
            if (RevitPlugin.Instance.CommandInProgress)
            {
                DocumentStorage.Logger.WriteTrace("CMD ENDED: ReloadXref");
                return Result.Succeeded;
            }
            RevitPlugin.Instance.CommandInProgress = true;
            DocumentStorage.DsDocument ds = Utils.GetActiveDsDocument();
            // Casting to object makes this a plain reference comparison, so any overloaded
            // equality operator on DsDocument is bypassed.
            if (null == (object)ds)
            {
                MessageBox.Show(RevitPlugin.Instance.GetAppWindow(),
                    DocumentStorage.LocalizedStrings.NotPWDocumentWarning, DocumentStorage.LocalizedStrings.GeneralDlgTitle,
                    MessageBoxButtons.OK, MessageBoxIcon.Warning);
                DocumentStorage.Logger.WriteTrace("CMD ENDED: ReloadXref");
                RevitPlugin.Instance.CommandInProgress = false;
                return Result.Succeeded;
            }
            // The finally block logs the end and clears the flag even if OnReferenceChanged
            // throws.
            try
            {
                // A remote document updates its own references with a null last argument. A remote
                // family fails this test and also the LocalFile test below, so nothing is reloaded
                // for it.
                if (ds.IsRemote && DocumentStorage.DocType.Family != ds.DocType)
                {
                    // Local reference update is not mandatory since references are
                    // updates without modifying central file.
                    RevitPlugin.Instance.OnReferenceChanged(ds, false, new List<string>(), null);
                }
                else if (DocumentStorage.DocType.LocalFile == ds.DocType)
                {
                    // For a local copy the central file is the target, and the local document is
                    // passed as the last argument.
                    RevitPlugin.Instance.OnReferenceChanged(ds.CentralFile, false, new List<string>(), ds);
                }
            }
            finally
            {
                DocumentStorage.Logger.WriteTrace("CMD ENDED: ReloadXref");
                RevitPlugin.Instance.CommandInProgress = false;
            }
            return Result.Succeeded;
        }

        #endregion
    }

    [Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)]
    [Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual)]
    /// <summary>
    /// Command handler for Update Server Copy command for Central file
    /// dropdown button
    /// </summary>
    public partial class UpdateServerCopy : IExternalCommand
    {
        public UpdateServerCopy() { }
    }
}
