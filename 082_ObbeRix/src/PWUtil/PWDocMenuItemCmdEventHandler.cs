using System;

namespace PWUtil
{
    /// <summary>
    /// This class handles the Document Command that is fired when one of the Document Menu Items is clicked.
    /// </summary>
    internal class PWDocMenuItemCmdEventHandler
    {
        public PWDocMenuItemCmdEventHandler( PWDocItem pDocItem, int cmdID )
        {
            m_cmdID = cmdID;
            m_pDocItem = pDocItem;
        }

        public void docMenuItem_Click( System.Object sender, System.EventArgs eventArgs )
        {
            m_pDocItem.ExecuteDocumentCommand( m_cmdID );
        }

        protected int m_cmdID;
        protected PWDocItem m_pDocItem;
    }
}
