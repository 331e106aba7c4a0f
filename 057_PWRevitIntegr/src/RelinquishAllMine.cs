// The Execute half of RelinquishAllMine, which only 004 held (in Worksets.cs, beside classes 057 holds newer), in 057's
// names (DS for 004's DocumentStorage).
using Autodesk.Revit.UI;
using System.Windows.Forms;

namespace PWRevitIntegr
{
    public partial class RelinquishAllMine
    {
        /// <summary>
        /// Temporarily hack since base implementation does not work properly in Revit 2012/2013
        /// </summary>
        public override Result Execute()
        {
            m_CommandResult = DS.ErrStatus.OK;
            DS.DsDocument ds = Utils.GetActiveDsDocument();
            if (null == ds)
            {
                DS.Logger.WriteTrace("Current document is not managed, so command will not be integrated");
                DoStdCommandHandling();
                return Result.Succeeded;
            }

            // Check if file opened from central file and is opened under Rserve
            // mode then resave it prior to opening to writeable mode
            if ((DS.DocType.CentralFile == ds.DocType && ds.IsReadOnly && ds.IsOpenInRevit)
                || (DS.DocType.LocalCopy == ds.DocType && !ds.CentralFile.IsWritable))
            {
                string strFile = ds.AppFilePath;
                string strCFReadOnlyError = DS.LocalizedStrings.CFReadOnlyError;
                if (DS.DocType.LocalCopy == ds.DocType)
                {
                    strCFReadOnlyError = DS.LocalizedStrings.CFCantBeWrittenError;
                    strFile = ds.CentralFile.AppFilePath;
                    DS.Logger.WriteWarning("Central file " + strFile + " is denied to modify because it can't be updated on server");
                }
                else
                {
                    DS.Logger.WriteWarning("Central file " + strFile + " is denied to modify because it is open as read-only in Revit");
                }
                MessageBox.Show(
                    RevitPlugin.Instance.GetAppWindow(),
                    string.Format(strCFReadOnlyError, System.IO.Path.GetFileName(strFile)),
                    DS.LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return Result.Succeeded;
            }

            if (ds.DocType != DS.DocType.LocalCopy)
            {
                DS.Logger.WriteTrace("Current document is not a local copy,so command will not be integrated");
                DoStdCommandHandling();
                return Result.Succeeded;
            }

            // Stop checking local/server time here to notify only for offline
            // Revit sessions
            ds.CentralFile.StopPermissionFileCheckInThread();
            // Explicitly start writing to server first
            ds.CentralFile.WritingPermissionDocuments = true;
            // Check if local permission file was checked in. If no then do it
            // here with user notification
            if (!ds.CentralFile.IsPermissionFilesWerentCheckedIn && !Utils.UpdatePermissions_Before(ds.CentralFile.DocID, true))
            {
                m_CommandResult = DS.ErrStatus.CouldNotSaveLocalPermisionFile;
                // Stop writing to server
                ds.CentralFile.WritingPermissionDocuments = false;
                return Result.Succeeded;
            }
            // Execute standard command
            DoStdCommandHandling();
            // Write result to server, add checkin file action in local permission file
            // and upload this file to the server from before
            Utils.UpdatePermissions_After(ds.CentralFile.DocID);
            // Stop writing to server
            ds.CentralFile.WritingPermissionDocuments = false;
            return Result.Succeeded;
        }
    }
}
