using System;
using System.Runtime.InteropServices;
using aaCmdTarget;

namespace SessionFileMgr
{
    /// <summary>
    /// Represents the standard command that checks the document out to the working directory.
    /// </summary>
    [ComVisible(true)]
    public class CommandCheckOut : CommandBase, ISFMCommand
    {
        public CommandCheckOut()
        {
            m_iCmdGroupID = 1;
            m_iCmdID = (int)StdCommandsIds.CheckOut;
            m_sName = LocalizedStrings.CheckOut;
        }

        /// <summary>
        /// This command changes the document in the DMS database.
        /// </summary>
        public new bool IsChangingDMS()
        {
            return true;
        }

        /// <summary>
        /// The command serves a document that no one has checked out.
        /// </summary>
        public new DocumentStates getSupportedDocumentState()
        {
            return DocumentStates.CopiedOut | DocumentStates.ReadOnly;
        }

        public override bool Execute(Guid documenID)
        {
            System.Text.StringBuilder fileName = new System.Text.StringBuilder(1024);
            return NativeMethods.GUIDCheckOutDocument(ref documenID, aaApi.GetWorkingDirectory(), fileName, fileName.Capacity);
        }
    }
}
