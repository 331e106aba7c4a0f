// The Execute half of UpdateServerCopy, which no copy holds: in the pattern of its sibling ribbon commands
// (DocProperties, ReloadXref), it saves the active DMS document and writes it back to the data source.
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace PWRevitIntegr
{
    public partial class UpdateServerCopy
    {
        public virtual Result Execute(ExternalCommandData pCommandData, ref string pMessage, ElementSet pElements)
        {
            if (RevitPlugin.Instance.CommandInProgress)
                return Result.Succeeded;

            DS.DsDocument dsDoc = Utils.GetActiveDsDocument();
            if (null == dsDoc || !dsDoc.IsRemote)
            {
                MessageBox.Show(RevitPlugin.Instance.GetAppWindow(), DS.LocalizedStrings.NotPWDocumentWarning, DS.LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return Result.Succeeded;
            }

            RevitPlugin.Instance.CommandInProgress = true;
            RevitPlugin.Instance.UpdateServerCopyInProgress = true;
            try
            {
                // the host writes its model into the working copy, then the copy goes to the data source
                Document doc = Utils.GetCurrentDocument();
                if (null != doc && doc.IsModified)
                    doc.Save();
                return dsDoc.UpdateServerCopy(true, DS.ARecType.None) ? Result.Succeeded : Result.Failed;
            }
            finally
            {
                RevitPlugin.Instance.UpdateServerCopyInProgress = false;
                RevitPlugin.Instance.CommandInProgress = false;
            }
        }
    }
}
