using System;
using System.Runtime.InteropServices;
using aaCmdTarget;

namespace SessionFileMgr
{
    /// <summary>
    /// Represents a base command.
    /// </summary>
    [ComVisible(true)]
    public class CommandBase : ISFMCommand
    {
        /// <summary>
        /// When overridden by a derived class, contains the code for executing the command.
        /// </summary>
        /// <param name="documenID">Document ID</param>
        public virtual bool Execute(Guid documenID)
        {
            throw new Exception("The method or operation is not implemented.");
        }

        /// <summary>
        /// Indicates whether this command makes changes to the document management system database.
        /// </summary>
        /// <returns>true if this command makes changes to the DMS database; otherwise, false.</returns>
        public bool IsChangingDMS()
        {
            return false;
        }

        /// <summary>
        /// Indicates whether this command makes changes to local files.
        /// </summary>
        /// <returns>true if this command makes changes to the local files; otherwise, false.</returns>
        public bool IsChangingLocalDocument()
        {
            return false;
        }

        /// <summary>
        /// Return the command ID
        /// </summary>
        /// <returns>Comand identifier</returns>
        public int getCmdID()
        {
            return m_iCmdID;
        }

        /// <summary>
        /// Return the command name
        /// </summary>
        /// <returns>Comand name</returns>
        public string getCmdDisplayName()
        {
            return m_sName;
        }

        /// <summary>
        /// Returns an empty string for this command. Supported file types for this command.
        /// </summary>
        /// <returns>Empty string</returns>
        public string getSupportedMimeType()
        {
            return "";
        }

        /// <summary>
        /// Returns the supported document states of the command.
        /// </summary>
        /// <returns>Supported document states of the command</returns>
        public DocumentStates  getSupportedDocumentState()
        {
            return DocumentStates.CheckedOut | DocumentStates.CopiedOut | DocumentStates.Exported |
                DocumentStates.Going | DocumentStates.Locked | DocumentStates.ReadOnly | DocumentStates.FinalStatus;
        }

        /// <summary>
        /// Return the command group ID
        /// </summary>
        /// <returns>Command group identifier</returns>
        public int getCmdGroupID()
        {
            return m_iCmdGroupID;
        }

        /// <summary>
        /// Return the command handled actions
        /// </summary>
        /// <returns>HandledActions.ContextMenu</returns>
        public HandledActions getHandledActions()
        {
            return HandledActions.ContextMenu;
        }

        /// <summary>
        /// Indicates the types of Document categories that the command should handle.
        /// </summary>
        /// <returns>Empty string</returns>
        public string SupportedIDCategories()
        {
            return "";
        }

        /// <summary>
        /// Returns false for not supporting this type sommands to aaCmdTarget library.
        /// </summary>
        /// <returns>false</returns>
        public bool IsMultiSeletionSupported()
        {
            return false;
        }

        protected int m_iCmdID = 0;

        protected string m_sName = "";

        protected int m_iCmdGroupID = 0;
    } 
}
