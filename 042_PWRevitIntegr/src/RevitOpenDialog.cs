/*
 * A modal WinForms dialog for opening a document: it shows the document's path and collects the
 * workset, audit, create-local and detach choices. When the form loads, it closes at once if there
 * is no document or the document is already open in the application; otherwise
 * ValidateGroupBoxState enables and presets the options from the document's state. The Open and
 * Cancel buttons record an ErrStatus and close the form. The caller then reads the choices through
 * the public getters.
 */
namespace PWRevitIntegr
{
  using System;
  using System.Threading;
  using System.Runtime.InteropServices;
  using System.Windows;
  using System.Windows.Forms;

  using Autodesk.Revit;
  using Autodesk.Revit.UI;
  using Autodesk.Revit.DB;
  using Autodesk.Revit.Attributes;

  using DS;

  /// <summary>
  /// This class contains implementation of the Revit Plug-in dialog
  /// </summary>
  public class RevitOpenDialog : System.Windows.Forms.Form
  {
    /// <summary>
    /// The class constructor.
    /// </summary>
    public RevitOpenDialog(DsDocument oDoc, OpenDlgType Type)
      : base()
    {
      // If any step below throws, the finally block disposes the base form so the partly built
      // controls are released, and the exception still propagates.
      bool fCtorSucceeded = false;
      try
      {
        this.m_odType = Type;
        this.m_oDoc = oDoc;
        this.m_bIsDocWorkShared = false;
        // Counts as opened from the explorer only when a document was passed in.
        this.m_bIsOpenFromPWE = (null != oDoc);
        this.m_bIsDocAlreadyOpened = false;
        this.m_bDisableCreateLocalCopy = false;
        this.m_bIsTransmitted = false;
        // The UI culture is switched while InitializeComponent runs, so ApplyResources loads texts
        // and layout for the DocStorage culture; the thread's culture is restored afterwards.
        System.Globalization.CultureInfo oldUICulture = System.Threading.Thread.CurrentThread.CurrentUICulture;
        System.Threading.Thread.CurrentThread.CurrentUICulture = DocStorage.Instance.PWCulture;
        this.InitializeComponent();
        // Must run after InitializeComponent, because it resizes the buttons that are placed in
        // flowPanel there.
        this.ArrangeButtons();
        System.Threading.Thread.CurrentThread.CurrentUICulture = oldUICulture;
        fCtorSucceeded = true;
      }
      finally
      {
        if ( !fCtorSucceeded )
        {
          base.Dispose(true);
        }
      }
    }

    /// <summary>
    /// The class constructor.
    /// </summary>
    public RevitOpenDialog()
      : base()
    {
      // With this constructor m_oDoc stays null, so the Load handler closes the form right away.
      bool fCtorSucceeded = false;
      try
      {
        System.Globalization.CultureInfo oldUICulture = System.Threading.Thread.CurrentThread.CurrentUICulture;
        System.Threading.Thread.CurrentThread.CurrentUICulture = DocStorage.Instance.PWCulture;
        this.InitializeComponent();
        this.ArrangeButtons();
        System.Threading.Thread.CurrentThread.CurrentUICulture = oldUICulture;
        fCtorSucceeded = true;
      }
      finally
      {
        if ( !fCtorSucceeded )
        {
          base.Dispose(true);
        }
      }
    }

    /// <summary>
    /// Dipose called objest
    /// </summary>
    /// <param name="disposing">True if manage resources should be dispose</param>
    [System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
    protected override void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
    {
      // On explicit disposal, the designer container is released first, and the finally block
      // makes sure the base form is disposed even if that step throws.
      if ( disposing )
      {
        try
        {
          if ( components != null )
          {
            components.Dispose();
          }
        }
        finally
        {
          base.Dispose(true);
        }
      }
      else
      {
        // On the finalizer path, only the base form is told to clean up.
        base.Dispose(false);
      }
    }

    #region Windows generated code

    /// <summary>
    /// Required method for Designer support - do not modify
    /// the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {
      System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(RevitOpenDialog));

      this.lblSelectFile = new System.Windows.Forms.Label();
      this.txtFileName = new System.Windows.Forms.TextBox();
      this.btnOpen = new System.Windows.Forms.Button();
      this.btnCancel = new System.Windows.Forms.Button();
      this.gpbWorksharing = new System.Windows.Forms.GroupBox();
      this.chbCreateLoc = new System.Windows.Forms.CheckBox();
      this.chbDetach = new System.Windows.Forms.CheckBox();
      this.chbAudit = new System.Windows.Forms.CheckBox();
      this.gpbWorkSet = new System.Windows.Forms.GroupBox();
      this.rbtAll = new System.Windows.Forms.RadioButton();
      this.rbtLastViewed = new System.Windows.Forms.RadioButton();
      this.rbtEditable = new System.Windows.Forms.RadioButton();
      this.rbtSpecify = new System.Windows.Forms.RadioButton();
      this.flowPanel = new System.Windows.Forms.FlowLayoutPanel();
      this.tablePanel = new System.Windows.Forms.TableLayoutPanel();
      this.gpbWorksharing.SuspendLayout();
      this.gpbWorkSet.SuspendLayout();
      this.flowPanel.SuspendLayout();
      this.tablePanel.SuspendLayout();
      this.SuspendLayout();
      // 
      // lblSelectFile
      // 
      resources.ApplyResources(this.lblSelectFile, "lblSelectFile");
      this.tablePanel.SetColumnSpan(this.lblSelectFile, 2);
      this.lblSelectFile.Name = "lblSelectFile";
      // 
      // txtFileName
      // 
      this.txtFileName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
      this.tablePanel.SetColumnSpan(this.txtFileName, 2);
      resources.ApplyResources(this.txtFileName, "txtFileName");
      this.txtFileName.Name = "txtFileName";
      this.txtFileName.ReadOnly = true;
      // 
      // btnOpen
      // 
      resources.ApplyResources(this.btnOpen, "btnOpen");
      this.btnOpen.Name = "btnOpen";
      this.btnOpen.UseVisualStyleBackColor = true;
      this.btnOpen.Click += new System.EventHandler(this.btnOpen_Click);
      // 
      // btnCancel
      // 
      resources.ApplyResources(this.btnCancel, "btnCancel");
      this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
      this.btnCancel.Name = "btnCancel";
      this.btnCancel.UseVisualStyleBackColor = true;
      this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
      // 
      // gpbWorksharing
      // 
      resources.ApplyResources(this.gpbWorksharing, "gpbWorksharing");
      this.gpbWorksharing.Controls.Add(this.chbCreateLoc);
      this.gpbWorksharing.Controls.Add(this.chbDetach);
      this.gpbWorksharing.Name = "gpbWorksharing";
      this.gpbWorksharing.TabStop = false;
      // 
      // chbCreateLoc
      // 
      resources.ApplyResources(this.chbCreateLoc, "chbCreateLoc");
      this.chbCreateLoc.Name = "chbCreateLoc";
      this.chbCreateLoc.UseVisualStyleBackColor = true;
      this.chbCreateLoc.CheckedChanged += new System.EventHandler(this.chbCreateLoc_CheckedChanged);
      // 
      // chbDetach
      // 
      resources.ApplyResources(this.chbDetach, "chbDetach");
      this.chbDetach.Name = "chbDetach";
      this.chbDetach.UseVisualStyleBackColor = true;
      // 
      // chbAudit
      // 
      resources.ApplyResources(this.chbAudit, "chbAudit");
      this.chbAudit.Name = "chbAudit";
      this.chbAudit.UseVisualStyleBackColor = true;
      this.chbAudit.CheckedChanged += new System.EventHandler(this.chbAudit_CheckedChanged);
      // 
      // gpbWorkSet
      // 
      resources.ApplyResources(this.gpbWorkSet, "gpbWorkSet");
      this.gpbWorkSet.Controls.Add(this.rbtAll);
      this.gpbWorkSet.Controls.Add(this.rbtLastViewed);
      this.gpbWorkSet.Controls.Add(this.rbtEditable);
      this.gpbWorkSet.Controls.Add(this.rbtSpecify);
      this.gpbWorkSet.Name = "gpbWorkSet";
      this.tablePanel.SetRowSpan(this.gpbWorkSet, 2);
      this.gpbWorkSet.TabStop = false;
      // 
      // rbtAll
      // 
      resources.ApplyResources(this.rbtAll, "rbtAll");
      this.rbtAll.Name = "rbtAll";
      this.rbtAll.TabStop = true;
      this.rbtAll.UseVisualStyleBackColor = true;
      this.rbtAll.CheckedChanged += new System.EventHandler(this.rbtAll_CheckedChanged);
      // 
      // rbtLastViewed
      // 
      resources.ApplyResources(this.rbtLastViewed, "rbtLastViewed");
      this.rbtLastViewed.Checked = true;
      this.rbtLastViewed.Name = "rbtLastViewed";
      this.rbtLastViewed.TabStop = true;
      this.rbtLastViewed.UseVisualStyleBackColor = true;
      this.rbtLastViewed.CheckedChanged += new System.EventHandler(this.rbtLastViewed_CheckedChanged);
      // 
      // rbtEditable
      // 
      resources.ApplyResources(this.rbtEditable, "rbtEditable");
      this.rbtEditable.Name = "rbtEditable";
      this.rbtEditable.TabStop = true;
      this.rbtEditable.UseVisualStyleBackColor = true;
      this.rbtEditable.CheckedChanged += new System.EventHandler(this.rbtEditable_CheckedChanged);
      // 
      // rbtSpecify
      // 
      resources.ApplyResources(this.rbtSpecify, "rbtSpecify");
      this.rbtSpecify.Name = "rbtSpecify";
      this.rbtSpecify.TabStop = true;
      this.rbtSpecify.UseVisualStyleBackColor = true;
      this.rbtSpecify.CheckedChanged += new System.EventHandler(this.rbtSpecify_CheckedChanged);
      // 
      // flowPanel
      // 
      resources.ApplyResources(this.flowPanel, "flowPanel");
      this.tablePanel.SetColumnSpan(this.flowPanel, 2);
      this.flowPanel.Controls.Add(this.btnCancel);
      this.flowPanel.Controls.Add(this.btnOpen);
      this.flowPanel.Name = "flowPanel";
      // 
      // tablePanel
      // 
      resources.ApplyResources(this.tablePanel, "tablePanel");
      this.tablePanel.Controls.Add(this.chbAudit, 0, 2);
      this.tablePanel.Controls.Add(this.lblSelectFile, 0, 0);
      this.tablePanel.Controls.Add(this.flowPanel, 0, 4);
      this.tablePanel.Controls.Add(this.txtFileName, 0, 1);
      this.tablePanel.Controls.Add(this.gpbWorkSet, 1, 2);
      this.tablePanel.Controls.Add(this.gpbWorksharing, 0, 3);
      this.tablePanel.Name = "tablePanel";
      // 
      // RevitOpenDialog
      // 
      this.AcceptButton = this.btnOpen;
      resources.ApplyResources(this, "$this");
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.CancelButton = this.btnCancel;
      this.ControlBox = false;
      this.Controls.Add(this.tablePanel);
      this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
      this.MaximizeBox = false;
      this.MinimizeBox = false;
      this.Name = "RevitOpenDialog";
      this.ShowIcon = false;
      this.ShowInTaskbar = false;
      this.Load += new System.EventHandler(this.RevitOpenDialog_Load);
      this.gpbWorksharing.ResumeLayout(false);
      this.gpbWorksharing.PerformLayout();
      this.gpbWorkSet.ResumeLayout(false);
      this.gpbWorkSet.PerformLayout();
      this.flowPanel.ResumeLayout(false);
      this.flowPanel.PerformLayout();
      this.tablePanel.ResumeLayout(false);
      this.tablePanel.PerformLayout();
      this.ResumeLayout(false);
      this.PerformLayout();
    }

    #endregion Windows generated code

    #region User code

    #region UI Event Handling

    /// <summary>
    /// Event handler for when user clicks Audit Check Box
    /// </summary>
    private void chbAudit_CheckedChanged(object sender, System.EventArgs e)
    {
      // Checking Audit asks for confirmation. Answering No unchecks the box, which re-enters this
      // handler with Checked false, so no second prompt appears.
      if ( this.chbAudit.Checked )
      {
        if ( System.Windows.Forms.DialogResult.No == System.Windows.Forms.MessageBox.Show(this, LocalizedStrings.AuditWarningMsgBoxMessage, LocalizedStrings.AuditWarningMsgBoxTitle, System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question) )
        {
          this.chbAudit.Checked = false;
        }
      }
    }

    /// <summary>
    /// Event handler for when user wants to work with local folder
    /// </summary>
    private void chbDetach_CheckedChanged(object sender, System.EventArgs e)
    {
      // This handler is attached only in ValidateGroupBoxState. Confirming Detach clears Create
      // local, since the two options exclude each other.
      if ( this.chbDetach.Checked )
      {
        DialogResult res = System.Windows.Forms.MessageBox.Show(this, LocalizedStrings.DetachWarningMsgBoxMessage, LocalizedStrings.DetachWarningMsgBoxTitle, System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question);
        if ( DialogResult.Yes == res )
        {
          if ( this.chbCreateLoc.Checked )
          {
            this.chbCreateLoc.Checked = false;
          }
        }
        else if ( DialogResult.No == res )
        {
          // Answering No reverts the box, and this re-entry does not prompt again.
          this.chbDetach.Checked = false;
        }
      }
    }

    /// <summary>
    /// The reverse rule: checking Create local clears Detach. Clearing Detach from here shows no
    /// prompt, because the detach handler prompts only when the box becomes checked.
    /// </summary>
    private void chbCreateLoc_CheckedChanged(object sender, System.EventArgs e)
    {
      if ( this.chbDetach.Checked && this.chbCreateLoc.Checked )
      {
        this.chbDetach.Checked = false;
      }
    }

    /// <summary>
    /// Updates the selected value to WorkSet state variable
    /// </summary>
    private void ValidateRadioBTNState()
    {
      // The state is recomputed from all four buttons, so the result does not depend on which
      // button raised the event. If none is checked, m_wsState keeps its previous value.
      if ( this.rbtAll.Checked )
      {
        this.m_wsState = WorkSetState.open_All;
      }
      else if ( this.rbtEditable.Checked )
      {
        this.m_wsState = WorkSetState.open_Editable;
      }
      else if ( this.rbtLastViewed.Checked )
      {
        this.m_wsState = WorkSetState.open_LastViewed;
      }
      else if ( this.rbtSpecify.Checked )
      {
        this.m_wsState = WorkSetState.open_Specify;
      }
    }

    /// <summary>
    /// Event handler for All workset state
    /// </summary>
    private void rbtAll_CheckedChanged(object sender, System.EventArgs e)
    {
      ValidateRadioBTNState();
    }

    /// <summary>
    /// Event handler for Editable workset state
    /// </summary>
    private void rbtEditable_CheckedChanged(object sender, System.EventArgs e)
    {
      ValidateRadioBTNState();
    }

    /// <summary>
    /// Event handler for LastViewed workset state
    /// </summary>
    private void rbtLastViewed_CheckedChanged(object sender, System.EventArgs e)
    {
      ValidateRadioBTNState();
    }

    /// <summary>
    /// Event handler for Specify workset state
    /// </summary>
    private void rbtSpecify_CheckedChanged(object sender, System.EventArgs e)
    {
      ValidateRadioBTNState();
    }

    #endregion

    /// <summary>
    /// Resets checkboxes and groupboexes to its default state
    /// </summary>
    private void ResetCheckBoxesState()
    {
      bool bCreateLocalStatus = false;

      // check the property of Always create local copy
      if ( this.m_oDoc != null && this.m_oDoc.DocType == DocType.CentralFile )
      {
        bCreateLocalStatus = true;
      }
      chbCreateLoc.Checked = bCreateLocalStatus;
      chbDetach.Checked = false;
    }
    /// <summary>
    /// Updates status of all checkboxes depending on the configuration
    /// </summary>
    private void ValidateGroupBoxState()
    {
      //check if file is PW workshared **and** is not out-of-date **and** user did not do "Manage / Share with Other" previously
      bool bPWOpenOptionValid = ((null != this.m_oDoc) && (this.m_bIsDocWorkShared) &&
                (!this.m_bIsTransmitted));
      // The worksharing and workset options are usable only for a workshared document that has not
      // been transmitted.
      gpbWorkSet.Enabled = bPWOpenOptionValid;
      gpbWorksharing.Enabled = bPWOpenOptionValid;

      byte check;
      // validate if CreateLocalCopy option should be disabled
      bool bValidateAPIVer = (bPWOpenOptionValid && this.m_oDoc.DocType == DocType.CentralFile && !this.m_bIsDocVerOlder &&
                 this.m_oDoc.IsWritable && !this.m_oDoc.IsReadOnly);
      // Create local is enabled and checked together, only for a writable central file that is not
      // read-only and not an older version. For example, a local copy gets it unchecked and
      // disabled.
      chbCreateLoc.Enabled = (bValidateAPIVer && (!this.m_bDisableCreateLocalCopy));
      check = (byte)((bValidateAPIVer && !this.m_bDisableCreateLocalCopy) ? 1 : 0);
      chbCreateLoc.Checked = (0 != check);
      // For a transmitted workshared document, Detach is forced on and locked. For any other
      // workshared document it is cleared and left enabled.
      if ((this.m_oDoc != null) && (this.m_bIsDocWorkShared))
      {
        chbDetach.Checked = this.m_bIsTransmitted;
        chbDetach.Enabled = ( !this.m_bIsTransmitted);
      }
      else
      {
        chbDetach.Checked = false;
      }

      // The handler is attached after the assignments above, so presetting Checked raises no
      // warning prompt.
      chbDetach.CheckedChanged += new System.EventHandler(this.chbDetach_CheckedChanged);

      // Open is enabled only when a document is present.
      btnOpen.Enabled = (byte)((null == this.m_oDoc) ? 0 : 1) != 0;
    }

    /// <summary>
    /// Event handler invokes when Form is loaded 
    /// </summary>
    private void RevitOpenDialog_Load(object sender, System.EventArgs e)
    {
      DsDocument oDoc = this.m_oDoc;
      // Without a document there is nothing to open, so the form closes immediately.
      if (oDoc == null)
      {
        this.Close();
      }
      else
      {
        this.txtFileName.Text = oDoc.AppFilePath;

        // Puts the caret at the start with nothing selected, so the path is not shown highlighted.
        this.txtFileName.Select(0, 0);

        // Refused when the central file is already open in the application, or when this is a
        // local copy whose central file is open.
        if ((oDoc.DocType == DocType.CentralFile && DocStorage.Instance.IsDocumentOpenedInApp(oDoc.AppFilePath)) ||
        (oDoc.DocType == DocType.LocalCopy && oDoc.CentralFile != null && DocStorage.Instance.IsDocumentOpenedInApp(oDoc.CentralFile.AppFilePath)))
        {
          // Cancel is recorded before closing. The message is owned by the application window,
          // because this form is closing.
          this.m_ErrStatus = ErrStatus.Cancel;
          Close();
          System.Windows.Forms.MessageBox.Show((IWin32Window)RevitPlugin.Instance.GetAppWindow(), LocalizedStrings.DocumentAlreadyOpenedFromPW,
          LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Hand);
        }
        else
        {
          ValidateGroupBoxState();
        }
      }
    }

    /// <summary>
    /// Event handler invokes when user tries to open PW Document
    /// </summary>
    private void btnOpen_Click(object sender, System.EventArgs e)
    {
      // OK is recorded only when a document exists; otherwise the result is DocNotFound.
      if ( this.m_oDoc != null )
      {
        this.m_ErrStatus = ErrStatus.OK;
      }
      else
      {
        this.m_ErrStatus = ErrStatus.DocNotFound;
      }
      this.Close();
    }

    /// <summary>
    /// Event handler invokes when user closes dialog.
    /// </summary>
    private void btnCancel_Click(object sender, System.EventArgs e)
    {
      // Cancel is recorded explicitly before closing.
      this.m_ErrStatus = ErrStatus.Cancel;
      this.Close();
    }

    /// <summary>
    /// Selects default radio button by index
    /// </summary>
    /// <param name="lIndex">index of the radiobutton</param>
    private void SetDefaultWorksetIndex(int lIndex)
    {
      switch ( lIndex )
      {
        case 0:
          {
            this.rbtAll.Checked = true;
            break;
          }

        case 2:
          {
            this.rbtEditable.Checked = true;
            break;
          }

        case 3:
          {
            this.rbtLastViewed.Checked = true;
            break;
          }
        case 4:
          {
            this.rbtSpecify.Checked = true;
            break;
          }
      }
    }

    /// <summary>
    /// Make buttons same size
    /// </summary>
    private void ArrangeButtons()
    {
      // Every button gets the widest button's width. For example, Cancel at 75 and Open at 90 both
      // end up 90 wide.
      int maxButtonWidth = 0;

      foreach ( System.Windows.Forms.Control c in this.flowPanel.Controls )
      {
        if ( maxButtonWidth < c.Width )
        {
          maxButtonWidth = c.Width;
        }
      }

      foreach ( System.Windows.Forms.Control c in this.flowPanel.Controls )
      { //make all the buttons maxButtonWidth so that they all look the same
        c.Width = maxButtonWidth;
      }
    }
    #endregion

    #region Public interface

    /// <summary>
    /// Returns the value last computed by ValidateRadioBTNState.
    /// </summary>
    public WorkSetState GetWorkSetState()
    {
      return (this.m_wsState);
    }

    /// <summary>
    /// Checks whether Audit checkbox is checked or not
    /// </summary>
    /// <returns>TRUE if checked, otherwise - FALSE</returns>
    public bool IsAudit()
    {
      return (chbAudit.Checked);
    }

    /// <summary>
    /// Checks whether Detach from central checkbox is checked or not
    /// </summary>
    /// <returns>TRUE if checked, otherwise - FALSE</returns>
    public bool IsDetachFromCentral()
    {
      return chbDetach.Checked;
    }

    /// <summary>
    /// Checks whether Create New local checkbox is  checked or not
    /// </summary>
    /// <returns>TRUE if checked, otherwise - FALSE</returns>
    public bool IsCreateNewLocal()
    {
      return chbCreateLoc.Checked;
    }

    /// <summary>
    /// Gets resulting document
    /// </summary>
    /// <returns>Returns resulting DsDocument</returns>
    public DsDocument ResultDoc()
    {
      // This is the same DsDocument passed to the constructor, or null with the parameterless
      // constructor.
      return this.m_oDoc;
    }

    /// <summary>
    /// Gets whether the document is open already or not.
    /// </summary>
    public bool IsDocAlreadyOpen
    {
      get { return (this.m_bIsDocAlreadyOpened); }
    }
    #endregion

    #region Implementation

    private WorkSetState m_wsState; //Work set state for file opening
    private OpenDlgType m_odType; // command from which dialog is opened, used for worksharing UI
    private ErrStatus m_ErrStatus; // Error status during opening
    /// <summary>
    /// Null makes the Load handler close the form and keeps Open disabled.
    /// </summary>
    private DsDocument m_oDoc; // References to opened DsDocument

    private bool m_bIsDocAlreadyOpened;
    /// <summary>
    /// Is document workshared
    /// </summary>
    private bool m_bIsDocWorkShared;
    private bool m_bIsDocVerOlder;
    private bool m_bIsOpenFromPWE; //open from PW explorer
    private bool m_bDisableCreateLocalCopy;
    private bool m_bIsTransmitted;

    #endregion

    private System.Windows.Forms.Label lblSelectFile;
    private System.Windows.Forms.TextBox txtFileName;
    private System.Windows.Forms.Button btnOpen;
    private System.Windows.Forms.Button btnCancel;
    private System.Windows.Forms.GroupBox gpbWorksharing;
    private System.Windows.Forms.CheckBox chbCreateLoc;
    private System.Windows.Forms.CheckBox chbDetach;
    private System.Windows.Forms.CheckBox chbAudit;
    private System.Windows.Forms.GroupBox gpbWorkSet;
    private System.Windows.Forms.RadioButton rbtAll;
    private System.Windows.Forms.RadioButton rbtLastViewed;
    private System.Windows.Forms.RadioButton rbtEditable;
    private System.Windows.Forms.RadioButton rbtSpecify;
    private System.Windows.Forms.FlowLayoutPanel flowPanel;
    private System.Windows.Forms.TableLayoutPanel tablePanel;
    /// <summary>
    /// Created only if the designer adds components; Dispose checks it for null.
    /// </summary>
    private System.ComponentModel.Container components = null;
  }
}
