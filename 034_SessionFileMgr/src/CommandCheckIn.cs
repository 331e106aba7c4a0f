using System;
using System.Runtime.InteropServices;
using aaCmdTarget;

namespace SessionFileMgr
{
    /// <summary>
    /// Represents the standard command that checks the document in from its local copy.
    /// </summary>
    [ComVisible(true)]
    public class CommandCheckIn : CommandBase, ISFMCommand
    {
        public CommandCheckIn()
        {
            m_iCmdGroupID = 1;
            m_iCmdID = (int)StdCommandsIds.Checkin;
            m_sName = LocalizedStrings.CheckIn;
        }

        /// <summary>
        /// This command changes the document in the DMS database.
        /// </summary>
        public new bool IsChangingDMS()
        {
            return true;
        }

        /// <summary>
        /// The command serves a document checked out to the user.
        /// </summary>
        public new DocumentStates getSupportedDocumentState()
        {
            return DocumentStates.CheckedOut;
        }

        public override bool Execute(Guid documenID)
        {
            return NativeMethods.GUIDCheckInDocument(ref documenID);
        }
    }
}
