/*
 * Fills in the check-in dialog's load, show and OK-close handlers. On load, the document is looked
 * up by its GUID in the DMS client, and its name, description and file name are listed as one row.
 * The comment box's change handler then runs once, so the buttons start as that handler sets them.
 * ExitDialogWithIDOK stores the chosen CheckInType before closing with OK.
 */
using System;
using System.Windows.Forms;

namespace ObbeRix
{
    /// <summary>The check-in dialog's handlers whose bodies were native.</summary>
    public partial class CheckInDlg
    {
        /// <summary>
        /// Property ids of the document data buffer that the load handler reads.
        /// </summary>
        private const int DOC_NAME = 20, DOC_FILENAME = 21, DOC_DESC = 22;

        /// <summary>Lists the document being checked in and sets the buttons by the comment rule.</summary>
        private unsafe void CheckInDlg_Load(object sender, EventArgs e)
        {
            // m_docGuid is null-checked and then unboxed, so it must hold either null or a boxed
            // Guid.
            if (null != m_docGuid)
            {
                Guid guid = (Guid)m_docGuid;
                IntPtr buffer = PWUtil_Globals.aaApi_GUIDSelectDocumentDataBuffer(ref guid);
                if (IntPtr.Zero != buffer)
                {
                    // A buffer with no rows adds no list item, but it is still freed below.
                    if (0 < PWUtil_Globals.aaApi_DmsDataBufferGetCount(buffer))
                    {
                        ListViewItem item = new ListViewItem(new string(PWUtil_Globals.aaApi_DmsDataBufferGetStringProperty(buffer, DOC_NAME, 0)));
                        item.SubItems.Add(new string(PWUtil_Globals.aaApi_DmsDataBufferGetStringProperty(buffer, DOC_DESC, 0)));
                        item.SubItems.Add(new string(PWUtil_Globals.aaApi_DmsDataBufferGetStringProperty(buffer, DOC_FILENAME, 0)));
                        listViewDMaps.Items.Add(item);
                    }
                    PWUtil_Globals.aaApi_DmsDataBufferFree(buffer);
                }
            }
            // This runs even when no document was listed, so the buttons are always set once on
            // load.
            textBoxEditComment_TextChanged(textBoxEditComment, EventArgs.Empty);
        }

        private void CheckInDlg_Shown(object sender, EventArgs e)
        {
            textBoxEditComment.Focus();
        }

        /// <summary>Closes the dialog with OK and the chosen kind of check-in.</summary>
        private void ExitDialogWithIDOK(CheckInType type)
        {
            m_checkInType = type;
            DialogResult = DialogResult.OK;
            Close();
        }
    }
}
