/*
 * Runs a modal dialog that picks one group or family from a semicolon-separated list, shows a file
 * name derived from it with the required extension, and reports whether the user chose Save,
 * Cancel or Save to Disk. ShowSaveToDialog fills the combo box, stores the extension and mode
 * flags, rearranges buttons for quiet-save and family modes, selects an initial item and then
 * blocks in ShowDialog. The button handlers only record an ErrStatus and close the form. After it
 * returns, the caller reads the choices back through the public getters.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using DS;
using System.IO;
using System.Globalization;

namespace PWRevitIntegr
{
  public partial class RevitGroupSaveTo : Form
  {
    #region Windows Form Designer generated code

    private System.Windows.Forms.Button btnSaveToDisk;

    private System.Windows.Forms.Label lblGroups;

    private System.Windows.Forms.ComboBox cmbGroupToSave;

    private System.Windows.Forms.CheckBox chbIncAttachedDet;

    private System.Windows.Forms.Button btnCancel;

    private System.Windows.Forms.Button btnSave;

    private System.Windows.Forms.TextBox txtFileName;

    private System.Windows.Forms.Label lblFileName;

    private System.Windows.Forms.TextBox txtFolder;

    private System.Windows.Forms.Label lblFolder;

    private System.Windows.Forms.Button btnFolder;

    /// <summary>
    /// Required designer variable.
    /// </summary>
    private System.ComponentModel.Container components = null;

    public RevitGroupSaveTo()
    {
      // Set dialog name
      CultureInfo savedCsulture = System.Threading.Thread.CurrentThread.CurrentUICulture;
      // The PW culture is swapped in only around InitializeComponent so the resource manager loads
      // localized control texts, then the thread's original UI culture is restored.
      System.Threading.Thread.CurrentThread.CurrentUICulture = DocStorage.Instance.PWCulture;
      InitializeComponent();
      System.Threading.Thread.CurrentThread.CurrentUICulture = savedCsulture;

      // Cancel is the default, so a dialog closed without Save or Save to Disk reports Cancel.
      m_ErrStatus = ErrStatus.Cancel;
      m_sSelectedFolderID = "";
      m_bAllowSaveAll = false;
      m_bSaveGroup = true;
      // Minus one means no selection has been seen yet, so the first SelectedIndexChanged derives
      // the name from the selected item.
      m_lPreviousSelectedIndex = -1;
    }

    [System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
    protected override void Dispose(bool disposing)
    {
      try
      {
        if (disposing)
        {
          if (components != null)
          {
            components.Dispose();
          }
        }
      }
      finally
      {
        // Running in finally means the base form is disposed even if disposing the components
        // throws.
        base.Dispose(disposing);
      }
    }

    /// <summary>
    /// Required method for Designer support - do not modify 
    /// the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {
      System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(RevitGroupSaveTo));
      this.btnSaveToDisk = new System.Windows.Forms.Button();
      this.lblGroups = new System.Windows.Forms.Label();
      this.cmbGroupToSave = new System.Windows.Forms.ComboBox();
      this.chbIncAttachedDet = new System.Windows.Forms.CheckBox();
      this.btnCancel = new System.Windows.Forms.Button();
      this.btnSave = new System.Windows.Forms.Button();
      this.txtFileName = new System.Windows.Forms.TextBox();
      this.lblFileName = new System.Windows.Forms.Label();
      this.txtFolder = new System.Windows.Forms.TextBox();
      this.lblFolder = new System.Windows.Forms.Label();
      this.btnFolder = new System.Windows.Forms.Button();
      this.SuspendLayout();
      // 
      // btnSaveToDisk
      // 
      this.btnSaveToDisk.Cursor = System.Windows.Forms.Cursors.Default;
      resources.ApplyResources(this.btnSaveToDisk, "btnSaveToDisk");
      this.btnSaveToDisk.Name = "btnSaveToDisk";
      this.btnSaveToDisk.UseVisualStyleBackColor = true;
      this.btnSaveToDisk.Click += new System.EventHandler(this.btnSaveToDisk_Click);
      // 
      // lblGroups
      // 
      resources.ApplyResources(this.lblGroups, "lblGroups");
      this.lblGroups.Name = "lblGroups";
      // 
      // cmbGroupToSave
      // 
      this.cmbGroupToSave.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
      this.cmbGroupToSave.FormattingEnabled = true;
      resources.ApplyResources(this.cmbGroupToSave, "cmbGroupToSave");
      this.cmbGroupToSave.Name = "cmbGroupToSave";
      this.cmbGroupToSave.SelectedIndexChanged += new System.EventHandler(this.cmbGroupToSave_SelectedIndexChanged);
      // 
      // chbIncAttachedDet
      // 
      resources.ApplyResources(this.chbIncAttachedDet, "chbIncAttachedDet");
      this.chbIncAttachedDet.Checked = true;
      this.chbIncAttachedDet.CheckState = System.Windows.Forms.CheckState.Checked;
      this.chbIncAttachedDet.Name = "chbIncAttachedDet";
      this.chbIncAttachedDet.UseVisualStyleBackColor = true;
      // 
      // btnCancel
      // 
      this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
      resources.ApplyResources(this.btnCancel, "btnCancel");
      this.btnCancel.Name = "btnCancel";
      this.btnCancel.UseVisualStyleBackColor = true;
      this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
      // 
      // btnSave
      // 
      resources.ApplyResources(this.btnSave, "btnSave");
      this.btnSave.Name = "btnSave";
      this.btnSave.UseVisualStyleBackColor = true;
      this.btnSave.Click += new System.EventHandler(this.btnSave_Click);
      // 
      // txtFileName
      // 
      this.txtFileName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
      resources.ApplyResources(this.txtFileName, "txtFileName");
      this.txtFileName.Name = "txtFileName";
      this.txtFileName.ReadOnly = true;
      // 
      // lblFileName
      // 
      resources.ApplyResources(this.lblFileName, "lblFileName");
      this.lblFileName.Name = "lblFileName";
      // 
      // txtFolder
      // 
      this.txtFolder.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
      resources.ApplyResources(this.txtFolder, "txtFolder");
      this.txtFolder.Name = "txtFolder";
      this.txtFolder.ReadOnly = true;
      // 
      // lblFolder
      // 
      resources.ApplyResources(this.lblFolder, "lblFolder");
      this.lblFolder.Name = "lblFolder";
      // 
      // btnFolder
      // 
      resources.ApplyResources(this.btnFolder, "btnFolder");
      this.btnFolder.Name = "btnFolder";
      this.btnFolder.UseVisualStyleBackColor = true;
      this.btnFolder.Click += new System.EventHandler(this.btnFolder_Click);
      // 
      // RevitGroupSaveTo
      // 
      this.AcceptButton = this.btnSave;
      resources.ApplyResources(this, "$this");
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.CancelButton = this.btnCancel;
      this.ControlBox = false;
      this.Controls.Add(this.btnFolder);
      this.Controls.Add(this.txtFolder);
      this.Controls.Add(this.lblFolder);
      this.Controls.Add(this.btnSaveToDisk);
      this.Controls.Add(this.lblGroups);
      this.Controls.Add(this.cmbGroupToSave);
      this.Controls.Add(this.chbIncAttachedDet);
      this.Controls.Add(this.btnCancel);
      this.Controls.Add(this.btnSave);
      this.Controls.Add(this.txtFileName);
      this.Controls.Add(this.lblFileName);
      this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
      this.Name = "RevitGroupSaveTo";
      this.ShowIcon = false;
      this.ShowInTaskbar = false;
      this.ResumeLayout(false);
      this.PerformLayout();
    }
    #endregion

    #region Public methods

    /// <summary>
    /// Reset to 0 by ShowSaveToDialog and handed out as an int by FormatIndex.
    /// </summary>
    uint m_iFormatIndex;
    ErrStatus m_ErrStatus;

    private void btnSave_Click(object sender, EventArgs e)
    {
        // Each check returns before m_ErrStatus changes, so the dialog stays open with its status
        // untouched.
        if (String.IsNullOrEmpty(m_sSelectedFolderID))
        {
          // Warning: 'Please select PowerWorks Folder'
          MessageBox.Show(RevitPlugin.Instance.GetAppWindow(), LocalizedStrings.SelectPWFolderWarning, LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning);
          return;
        }

        if (String.IsNullOrEmpty(txtFileName.Text))
        {
          // Warning 'Please select File Name'
          MessageBox.Show(RevitPlugin.Instance.GetAppWindow(), LocalizedStrings.SelectFileNameWarning, LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning);
          return;
        }

      m_ErrStatus = ErrStatus.OK;
      Close();
    }

    private void btnCancel_Click(object sender, EventArgs e)
    {
      m_ErrStatus = ErrStatus.Cancel;
      Close();
    }

    private void btnSaveToDisk_Click(object sender, EventArgs e)
    {
      // Explore tells the caller that the user chose to save to disk instead of the selected
      // folder.
      m_ErrStatus = ErrStatus.Explore;
      Close();
    }

    /// <summary>
    /// Extension taken from sFormat, which GetFileName appends when the name lacks it.
    /// </summary>
    string m_sFileExt;

    private void cmbGroupToSave_SelectedIndexChanged(object sender, EventArgs e)
    {
      ComboBox cmbGroupSender = sender as ComboBox;
      if (cmbGroupSender != null)
      {
        // When the index matches the previous one, the typed text is only normalized; otherwise
        // the name is rebuilt from the new item's text.
        if (m_lPreviousSelectedIndex == cmbGroupSender.SelectedIndex)
          txtFileName.Text = GetFileName(txtFileName.Text);
        else txtFileName.Text = GetFileName(cmbGroupSender.SelectedItem.ToString());

        // With save-all allowed, index 0 is the save-all entry, so the box shows a localized
        // placeholder and cannot be edited.
        if (m_bAllowSaveAll && 0 == cmbGroupToSave.SelectedIndex)
        {
          // Add "Save all complex" option (from Revit Plugin)
          txtFileName.Enabled = false;
          txtFileName.ReadOnly = true;
        }
        else
        {
          txtFileName.Enabled = true;
          txtFileName.ReadOnly = false;
        }

        m_lPreviousSelectedIndex = cmbGroupSender.SelectedIndex;
      }
    }

    private string GetFileName(string sCurrentFileName)
    {
      string sFileName = "";
      if (m_bAllowSaveAll && 0 == cmbGroupToSave.SelectedIndex)
      {
        return LocalizedStrings.SameAsFamilyName;
      }

      if (String.IsNullOrEmpty(sCurrentFileName))
        return sFileName;

      // Any directory part is dropped and the extension is compared without regard to case. For
      // example, with ".rvt", "Wall Group" gives "Wall Group.rvt" and "x\Door.RVT" stays
      // "Door.RVT".
      sFileName = Path.GetFileName(sCurrentFileName);
      if (!sFileName.EndsWith(m_sFileExt, StringComparison.CurrentCultureIgnoreCase))
        sFileName += m_sFileExt;

      return sFileName;
    }

    public bool IsIncAttachedDet()
    {
      return chbIncAttachedDet.Checked;
    }

    public int GroupToSaveIndex()
    {
      return cmbGroupToSave.SelectedIndex;
    }

    /// <summary>
    /// Returns the normalized name, or the placeholder text when the save-all entry is selected.
    /// </summary>
    public string GetBaseFileName()
    {
      return GetFileName(txtFileName.Text);
    }

    public int FormatIndex()
    {
      return (int)m_iFormatIndex;
    }

    string m_sSelectedFolderID;
    bool m_bAllowSaveAll;
    bool m_bSaveGroup;
    int m_lPreviousSelectedIndex;

    public string GetSelectedFolderID()
    {
      return m_sSelectedFolderID;
    }

    public ErrStatus ShowSaveToDialog(
      string sFormat,
      string sGroupToSave,
      int iGroupIndex,
      bool bSaveGroup,
      bool bAllowSaveAll)
    {
      // Add items
      string[] groupStrings = sGroupToSave.Split(';');
      // Empty segments are skipped, so "A;;B;" yields two items, and iGroupIndex counts only the
      // kept items.
      for (int i = 0; i < groupStrings.Length; i++)
      {
        string sGroupItem = groupStrings[i];
        if (!String.IsNullOrEmpty(sGroupItem))
          cmbGroupToSave.Items.Add(sGroupItem);
      }

      m_iFormatIndex = 0;
      m_bAllowSaveAll = bAllowSaveAll;
      m_bSaveGroup = bSaveGroup;
      m_sFileExt = sFormat;

      // Save to Disk is hidden and Save is moved so its right edge lands where Save to Disk's did.
      // For example, Save to Disk at X 200 and width 90 with Save width 75 puts Save at X 215.
      if (DocStorage.Instance.IsUseCaptiveVar())
      {
        // Quiet Save from RFAs
        btnSaveToDisk.Visible = false;

        // Put the 'Save' button insted of 'btnSaveToDisk'
        Point ptSaveToBtnLoc = btnSaveToDisk.Location;
        Size szSaveToBtn = btnSaveToDisk.Size;

        Point ptBtnSaveLoc = btnSave.Location;
        Size szBtnSave = btnSave.Size;

        int xPos = ptSaveToBtnLoc.X;
        xPos -= szBtnSave.Width;
        Point ptNewLoc = new Point(szSaveToBtn.Width + xPos, ptBtnSaveLoc.Y);
        btnSave.Location = ptNewLoc;
      }

      // Family mode hides the checkbox, lifts the three buttons by the checkbox height and shrinks
      // the form by the same amount.
      if (!bSaveGroup)
      {
        this.Text = LocalizedStrings.SaveFamilyTitle;
        lblGroups.Text = LocalizedStrings.FamilyToSaveText;
        chbIncAttachedDet.Visible = false;

        // Calculate 'Save dlg'
        Point ptCancelBtnLoc = btnCancel.Location;
        // Both points read btnCancel, so Cancel keeps its own X and only moves up.
        Point ptSaveBtnloc = btnCancel.Location;

        Point ptNewLocCancelBtn;
        ptNewLocCancelBtn = new Point(ptSaveBtnloc.X, ptCancelBtnLoc.Y - chbIncAttachedDet.Height);
        btnCancel.Location = ptNewLocCancelBtn;

        Point ptCancelBtnLoc1 = btnCancel.Location;
        Point ptSaveDetBtnLoc = btnSaveToDisk.Location;
        Point ptNewLocSaveToDetBtn = new Point(ptSaveDetBtnLoc.X, ptCancelBtnLoc1.Y);
        btnSaveToDisk.Location = ptNewLocSaveToDetBtn;

        Point ptCancelBtnLoc2 = btnCancel.Location;
        Point ptSaveBtnloc1 = btnSave.Location;
        Point ptNewSaveBtnLoc = new Point(ptSaveBtnloc1.X, ptCancelBtnLoc2.Y);
        btnSave.Location = ptNewSaveBtnLoc;

        this.Height = this.Height - chbIncAttachedDet.Height;
        this.ResumeLayout(false);
        this.PerformLayout();
      }

      m_lPreviousSelectedIndex = -1;
      // A negative index falls back to 0. The list must hold at least one non-empty item and the
      // index must be within it.
      int index = iGroupIndex < 0 ? 0 : iGroupIndex;
      // Setting the index raises SelectedIndexChanged, which fills txtFileName; m_sFileExt and
      // m_bAllowSaveAll are set above for that reason.
      cmbGroupToSave.SelectedIndex = index;

      //--------------------

      ShowDialog(RevitPlugin.Instance.GetAppWindow());

      // This holds the status recorded by whichever handler closed the dialog.
      return m_ErrStatus;
    }

    #endregion
  } // public partial class RevitGroupSaveTo : Form
} // namespace PWRevitIntegr
