using System;
using System.Runtime.InteropServices;
using aaCmdTarget;

namespace SessionFileMgr
{
    /// <summary>
    /// Represents the standard command that copies the document out to the working directory.
    /// </summary>
    [ComVisible(true)]
    public class CommandCopyOut : CommandBase, ISFMCommand
    {
        public CommandCopyOut()
        {
            m_iCmdGroupID = 1;
            m_iCmdID = (int)StdCommandsIds.CopyOut;
            m_sName = LocalizedStrings.CopyOut;
        }

        /// <summary>
        /// This command changes the document in the DMS database.
        /// </summary>
        public new bool IsChangingDMS()
        {
            return true;
        }

        /// <summary>
        /// The command serves a document that is not checked out to the user.
        /// </summary>
        public new DocumentStates getSupportedDocumentState()
        {
            return DocumentStates.CopiedOut | DocumentStates.ReadOnly | DocumentStates.CheckedOutByOther | DocumentStates.FinalStatus;
        }

        public override bool Execute(Guid documenID)
        {
            System.Text.StringBuilder fileName = new System.Text.StringBuilder(1024);
            return NativeMethods.GUIDCopyOutDocument(ref documenID, aaApi.GetWorkingDirectory(), fileName, fileName.Capacity);
        }
    }
}
