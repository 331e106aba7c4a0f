using System.IO;
using System.Xml.Serialization;
using System.Windows.Forms;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;

namespace PWRevitIntegr
{
    /// <summary>
    /// Command handler for Worksets command
    /// </summary>
    public class Worksets : CommandBase
    {
        // ID_SETTINGS_PARTITIONS 33460
        public Worksets() : base(33460, "ID_SETTINGS_PARTITIONS") { }
    }

    /// <summary>
    /// Command handler for Editing Requests command
    /// </summary>
    public class EditingRequests : CommandBase
    {
        // 33911 Could be WM_ command also ID_WORKSET_EDITING_REQUESTS
        public EditingRequests() : base(33911, "ID_WORKSET_EDITING_REQUESTS") { }
    }

    /// <summary>
    /// Command handler for Relinquish all mine command
    /// </summary>
	public class RelinquishAllMine : CommandBase
	{
        /// <summary>
        /// Execution result of the modified command
        /// </summary>
        private DocumentStorage.ErrStatus m_CommandResult;

        // For wm command
		public RelinquishAllMine(int WmCommandId, string strCommandId) : base(WmCommandId, strCommandId)
		{
            m_CommandResult = DocumentStorage.ErrStatus.Ok;
		}
        // Command ID = 3363
        public RelinquishAllMine() : base(3363, "ID_RELINQUISH_ALL_MINE")
		{
            m_CommandResult = DocumentStorage.ErrStatus.Ok;
        }

        /// <summary>
        /// Temporarily hack since base implementation does not work properly in Revit 2012/2013
        /// </summary>
        public override Result Execute()
        {
            m_CommandResult = DocumentStorage.ErrStatus.Ok;
            DocumentStorage.DsDocument ds = Utils.GetActiveDsDocument();
            if (null == ds)
            {
                DocumentStorage.Logger.WriteTrace("Current document is not managed, so command will not be integrated");
                DoStdCommandHandling();
                return Result.Succeeded;
            }

            // Check if file opened from central file and is opened under Rserve
            // mode then resave it prior to opening to writeable mode
            if ((DocumentStorage.DocType.CentralFile == ds.DocType && ds.IsReadOnly && ds.IsOpenInRevit)
                || (DocumentStorage.DocType.LocalFile == ds.DocType && !ds.CentralFile.IsWritable))
            {
                string strFile = ds.AppFilePath;
                string strCFReadOnlyError = DocumentStorage.LocalizedStrings.CFReadOnlyError;
                if (DocumentStorage.DocType.LocalFile == ds.DocType)
                {
                    strCFReadOnlyError = DocumentStorage.LocalizedStrings.CFCantBeWrittenError;
                    strFile = ds.CentralFile.AppFilePath;
                    DocumentStorage.Logger.WriteWarning("Central file " + strFile + " is denied to modify because it can't be updated on server");
                }
                else
                {
                    DocumentStorage.Logger.WriteWarning("Central file " + strFile + " is denied to modify because it is open as read-only in Revit");
                }
                MessageBox.Show(
                    RevitPlugin.Instance.GetAppWindow(),
                    string.Format(strCFReadOnlyError, System.IO.Path.GetFileName(strFile)),
                    DocumentStorage.LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return Result.Succeeded;
            }

            if (ds.DocType != DocumentStorage.DocType.LocalFile)
            {
                DocumentStorage.Logger.WriteTrace("Current document is not a local copy,so command will not be integrated");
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
                m_CommandResult = DocumentStorage.ErrStatus.CouldNotSaveLocalPermisionFile;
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

        /// <summary>
        /// Provides access to CommandResult property
        /// </summary>
        public DocumentStorage.ErrStatus CommandResult { get { return m_CommandResult; } }
    }
}
