/*
 * Modal dialog that asks which group or family to save and whether to include attached details,
 * and shows the file name derived from the choice. ShowSaveToDialog fills the combo from a
 * semicolon-separated list, adjusts the layout for captive mode and for family saving, preselects
 * an entry, and shows the form over the host window. It then returns the status the button
 * handlers left in m_ErrStatus. The caller reads the choices back through the public getters, and
 * each selection change rewrites the file name through GetFileName.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Imaging;
using System.Windows.Forms;
using System.Windows.Interop;
using System.IO;
using System.Security.Cryptography;
 
using DocumentStorage;

namespace PWRevitIntegr
{
    public partial class RevitGroupSaveTo : Form
    {
        #region Constructor
        /// <summary>
        /// InitializeComponent runs under the culture from DocStorage so that localized resources
        /// load in that language, after which the thread's previous UI culture is put back. If
        /// anything throws, the finally block disposes the partly built form.
        /// </summary>
        public RevitGroupSaveTo()
        {
            bool bSuccess = false;
            try
            {
                System.Globalization.CultureInfo ci = System.Threading.Thread.CurrentThread.CurrentUICulture;
                System.Threading.Thread.CurrentThread.CurrentUICulture = (System.Globalization.CultureInfo)DocStorage.Instance.PWCulture;
                InitializeComponent();
                System.Threading.Thread.CurrentThread.CurrentUICulture = ci;
                // Cancel is the starting status, so any way of closing other than Save or Save to
                // disk reports a cancel.
                m_ErrStatus = ErrStatus.PW_SAVE_TO_STATUS_CANCEL;
                m_sSelectedFolderID = "";
                m_bAllowSaveAll = false;
                m_bSaveGroup = true;
                // -1 means no selection has been handled yet, so the first selection change takes
                // its name from the selected item.
                m_lPreviousSelectedIndex = -1;
                bSuccess = true;
            }
            finally
            {
                if (!bSuccess)
                {
                    this.Dispose(true);
                }
            }
        }
        #endregion

        #region Public functions
        // +
        ///////////////////////////////////////////////////////////////////////////
        // Name:            IsIncAttachedDet
        // Description:     Returns true if use checked the “Include attached details” 
        //                  checkbox, otherwise returns false.
        // Parameters:      
        // Returns:         bool
        // Throws:          
        // Notes:           
        // Modificator:     
        //
        public bool IsIncAttachedDet()
        {
            return chbIncAttachedDet.Checked;
        }
        // +
        ///////////////////////////////////////////////////////////////////////////
        // Name:            GroupToSaveIndex
        // Description:     Returns an index of selected group, -1 if no one is 
        //                  selected.
        // Parameters:      
        // Returns:         int
        // Throws:          
        // Notes:           
        // Modificator:     
        //
        public int GroupToSaveIndex()
        {
            return cmbGroupToSave.SelectedIndex;
        }
        // +
        ///////////////////////////////////////////////////////////////////////////
        // Name:            GetBaseFileName
        // Description:     Returns base file name, without location folder. Doesn't 
        //                  remove an extension.
        // Parameters:      
        // Returns:         string
        // Throws:          
        // Notes:           
        // Modificator:     
        //
        public string GetBaseFileName()
        {
            return GetFileName(txtFileName.Text);
        }
        // +
        ///////////////////////////////////////////////////////////////////////////
        // Name:            FormatIndex
        // Description:     Returns file format index.
        // Parameters:      
        // Returns:         int
        // Throws:          
        // Notes:           
        // Modificator:     
        //
        public int FormatIndex()
        {
            // Stored as uint and returned as int; ShowSaveToDialog sets it to 0.
            return (int)m_iFormatIndex;
        }
        // +
        ///////////////////////////////////////////////////////////////////////////
        // Name:            GetSelectedFolderID
        // Description:     Returns selected folder identifier.
        // Parameters:      
        // Returns:         string
        // Throws:          
        // Notes:           
        // Modificator:     
        //
        public string GetSelectedFolderID()
        {
            return m_sSelectedFolderID;
        }
        // +
        ///////////////////////////////////////////////////////////////////////////
        // Name:            ShowSaveToDialog
        // Description:     Creates, shows and returns save to dialog status.
        // Parameters:      
        // Returns:         ErrStatus
        // Throws:          
        // Notes:           
        // Modificator:     
        //
        public ErrStatus ShowSaveToDialog(string sFormat,
                                                   string sGroupToSave, int iGroupIndex, bool bSaveGroup,
                                                   bool bAllowSaveAll)
        {
            // Empty segments are skipped, so "A;;B;" adds A and B. Items are appended, so calling
            // this twice on one instance lists them twice.
            int iCount = 0;
            string[] sGroupList = sGroupToSave.Split(';');
            for (iCount = 0; iCount < sGroupList.Length; iCount++)
            {
                string sGroupName = sGroupList[iCount];
                if (!string.IsNullOrEmpty(sGroupName))
                {
                    cmbGroupToSave.Items.Add(sGroupName);
                }
            }
            m_iFormatIndex = 0;
            m_bAllowSaveAll = bAllowSaveAll;
            m_bSaveGroup = bSaveGroup;
            m_sFileExt = sFormat;
            // In captive mode the save-to-disk button is hidden and Save keeps its Y but moves to
            // disk X + disk width − Save width. For example, disk X 200, disk width 90 and Save
            // width 80 give X 210.
            if (DocStorage.Instance.IsUseCaptiveVar())
            {
                btnSaveToDisk.Visible = false;
                System.Drawing.Point ptnSaveTo = btnSave.Location;
                System.Drawing.Point ptnToDisk = btnSaveToDisk.Location;
                System.Drawing.Size sizeToDisk = btnSaveToDisk.Size;
                System.Drawing.Size sizeSave = btnSave.Size;
                int iXdif = (ptnToDisk.X - sizeSave.Width);
                System.Drawing.Point newposition = new System.Drawing.Point((sizeToDisk.Width + iXdif), ptnSaveTo.Y);
                btnSave.Location = newposition;
            }
            // For a family the title and label change and the details checkbox is hidden. Cancel
            // moves up by the checkbox height, the other two buttons take its new Y, and the form
            // shrinks by the same amount.
            if (!bSaveGroup)
            {
                this.Text = LocalizedStrings.SaveFamilyTitle;
                lblGroups.Text = LocalizedStrings.FamilyToSaveText;
                chbIncAttachedDet.Visible = false;

                System.Drawing.Point ptnSaveButton = btnCancel.Location;
                System.Drawing.Point ptnDetCB = btnCancel.Location;
                System.Drawing.Point newposition = new System.Drawing.Point(ptnDetCB.X, (ptnSaveButton.Y - chbIncAttachedDet.Height));
                btnCancel.Location = newposition;
                System.Drawing.Point ptnCafButton = btnCancel.Location;
                System.Drawing.Point ptnToDiskButton = btnSaveToDisk.Location;
                newposition = new System.Drawing.Point(ptnToDiskButton.X, ptnCafButton.Y);
                btnSaveToDisk.Location = newposition;

                System.Drawing.Point ptnAttButton = btnCancel.Location;
                System.Drawing.Point ptnSaveAttachButton = btnSave.Location;
                newposition = new System.Drawing.Point(ptnSaveAttachButton.X, ptnAttButton.Y);
                btnSave.Location = newposition;
                this.Height = (this.Height - chbIncAttachedDet.Height);
                this.ResumeLayout();
                this.PerformLayout();
            }
            m_lPreviousSelectedIndex = -1;
            // A negative index selects the first entry. Setting SelectedIndex raises
            // SelectedIndexChanged, which fills the file name before the dialog appears; an index
            // at or past the item count throws.
            int iSelIndex = (0 > iGroupIndex) ? 0 : iGroupIndex;
            cmbGroupToSave.SelectedIndex = iSelIndex;
            // Blocks until a button handler closes the form.
            ShowDialog(RevitPlugin.Instance.GetAppWindow());
            return m_ErrStatus;
        }
        #endregion

        #region Private functions
        // +
        ///////////////////////////////////////////////////////////////////////////
        // Name:            GetFileName
        // Description:     Returns a file name of format <current file name>.pwx(z).
        // Parameters:      IN sCurrentFileName - name of current file.
        // Returns:         string
        // Throws:          
        // Notes:           
        // Modificator:     
        //
        private string GetFileName(string sCurrentFileName)
        {
            // In save-all mode, entry 0 stands for all groups and always yields the localized
            // placeholder. Otherwise the folder part is stripped and the extension appended unless
            // it is already present (compared case-insensitively): with ".abc", "C:\dir\Door"
            // becomes "Door.abc" and "Door.ABC" is kept. Empty input returns "".
            string sTmpStr = "";
            if (m_bAllowSaveAll && 0  == cmbGroupToSave.SelectedIndex)
            {
                return LocalizedStrings.SameAsFamilyName;
            }
            if (string.IsNullOrEmpty(sCurrentFileName))
            {
                return sTmpStr;
            }
            sTmpStr = Path.GetFileName(sCurrentFileName);
            if (!sTmpStr.EndsWith(m_sFileExt, StringComparison.CurrentCultureIgnoreCase))
            {
                sTmpStr += m_sFileExt;
            }
            return sTmpStr;
        }
        #endregion

        #region Private events
        private void btnSave_Click(object sender, EventArgs e)
        {
            // Save needs both a folder ID and a file name; if either is missing, a warning is
            // shown and the dialog stays open with its status unchanged.
            if (string.IsNullOrEmpty(m_sSelectedFolderID))
            {
                System.Windows.Forms.MessageBox.Show(RevitPlugin.Instance.GetAppWindow(), LocalizedStrings.SelectPWFolderWarning, LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }
            if (string.IsNullOrEmpty(txtFileName.Text))
            {
                System.Windows.Forms.MessageBox.Show(RevitPlugin.Instance.GetAppWindow(), LocalizedStrings.SelectFileNameWarning, LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }
            m_ErrStatus = ErrStatus.PW_SAVE_TO_STATUS_OK;
            this.Close();
        }
        private void btnCancel_Click(object sender, EventArgs e)
        {
            m_ErrStatus = ErrStatus.PW_SAVE_TO_STATUS_CANCEL;
            this.Close();
        }
        /// <summary>
        /// Closes with the status that tells the caller to save to disk instead.
        /// </summary>
        private void btnSaveToDisk_Click(object sender, EventArgs e)
        {
            m_ErrStatus = ErrStatus.PW_SAVE_TO_STATUS_PWX;
            this.Close();
        }
        /// <summary>
        /// When the index equals the previous one, the current text is normalized rather than
        /// replaced, keeping the user's edits; a new index takes the item's name. In save-all mode,
        /// entry 0 disables the box, which then shows the placeholder.
        /// </summary>
        private void cmbGroupToSave_SelectedIndexChanged(object sender, EventArgs e)
        {
            ComboBox cmbSender = (ComboBox) sender;
            if (null != cmbSender)
            {
                if (m_lPreviousSelectedIndex == cmbSender.SelectedIndex)
                {
                    txtFileName.Text =  GetFileName(txtFileName.Text);
                }
                else
                {
                    txtFileName.Text = GetFileName(cmbSender.SelectedItem.ToString());
                }
                if ((m_bAllowSaveAll) && (0 == cmbSender.SelectedIndex))
                {
                    txtFileName.Enabled = false;
                    txtFileName.ReadOnly = true;
                }
                else
                {
                    txtFileName.Enabled = true;
                    txtFileName.ReadOnly = false;
                }
                m_lPreviousSelectedIndex = cmbSender.SelectedIndex;
            }
        }
        #endregion
    }
}
