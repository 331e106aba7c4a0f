using System;
using System.Diagnostics;
using System.Runtime.InteropServices;
using aaCmdTarget;
namespace SessionFileMgr
{
    /// <summary>
    /// Represents a command that opens a document within SessionFileManager.
    /// </summary>
    [ComVisible(true)]
    [Guid("D91A7F1A-E5FE-4304-8AC1-36C63E037D59")]
    public class CommandOpenInPWE:CommandBase, ISFMCommand
    {
        /// <summary>
        /// Initializes a new instance of the CommandOpenInPWE.
        /// </summary>
        public CommandOpenInPWE()
        {
            m_iCmdGroupID = 2;
            m_iCmdID = 100;
            m_sName = LocalizedStrings.ShowInPWE;
        }

        /// <summary>
        /// Opens the location of the document.
        /// </summary>
        /// <param name="documenID">Document ID</param>
        public override bool Execute(Guid documenID)
        {
            string itemPath = aaApi.GetPath(documenID, false);
            System.Diagnostics.Process.Start(itemPath);
            return true;
        }
    }
}
