using System;
using System.Runtime.InteropServices;
using aaCmdTarget;

namespace SessionFileMgr
{
    /// <summary>
    /// Represents the standard command that frees the document checked out to the user, leaving the server copy as it is.
    /// </summary>
    [ComVisible(true)]
    public class CommandFree : CommandBase, ISFMCommand
    {
        public CommandFree()
        {
            m_iCmdGroupID = 1;
            m_iCmdID = (int)StdCommandsIds.Free;
            m_sName = LocalizedStrings.Free;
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
            return NativeMethods.GUIDFreeDocument(ref documenID, (uint)NativeMethods.GetCurrentUserId());
        }
    }
}
