/*
 * A modal Windows Forms dialog that gathers options for bringing a CAD document into Revit as a
 * link or an import: color, layer and unit modes, a positioning mode, a target view and several
 * check boxes. The caller builds it with the document, a semicolon-separated list of placement
 * targets and the link and manual-positioning flags, then calls ShowAttachCADLinkDialog. The Load
 * handler sets the default selections and maps each offered positioning radio button to an integer
 * code. Combo-box handlers copy the selected indices into state fields, and the getters read those
 * fields and the controls after the dialog closes. If the user does not confirm, the document is
 * closed and released.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Autodesk.Revit.UI;
using DS;

namespace PWRevitIntegr
{
    public class RevitAttachCADOptionDLG : Form
    {
        /// <summary>
        /// Maps each offered positioning radio button to the code that GetPositioningState returns;
        /// it is filled only in the Load handler, and buttons left out of it never yield a code.
        /// </summary>
        private Dictionary<RadioButton, int> m_positions;
        private bool m_bDisableManualPositioning;
        private GroupBox grpPositioning;
        private RadioButton rbtManualCenter;
        private RadioButton rbtManualBasePoint;
        private RadioButton rbtManualOrigin;
        private RadioButton rbtAutoOriginToOrigin;
        private RadioButton rbtAutoBySharedCoordinates;
        private RadioButton rbtAutoCenterToCenter;
        private Button btnCancel;
        private Button btnOpen;
        private TextBox txtFileName;
        private Label lblSelectFile;
        private ComboBox cmbColors;
        private Label lblColors;
        private Label lblLayers;
        private ComboBox cmbLayers;
        private Label lblImportUnits;
        private ComboBox cmbImportUnits;
        private TextBox txtCustomFactor;
        private CheckBox chbCurrentViewOnly;
        private Label lblPlaceAt;
        private ComboBox cmbPlaceAt;
        private CheckBox chbOrientToView;
        /// <summary>
        /// These three states are set by casting combo-box indices directly, so each enum's order
        /// must match the order of the resource items in its combo box.
        /// </summary>
        private ColorState m_csState;
        private LayersState m_lsState;
        private ImportUnitsState m_isState;
        /// <summary>
        /// Set only by the Open and Cancel button handlers; Init does not set it.
        /// </summary>
        private ErrStatus m_ErrStatus;
        private DsDocument m_oDoc;
        private bool m_bIsLink;
        private CheckBox chbCorrectLines;
        private System.ComponentModel.Container components;

        /// <summary>
        /// The thread's UI culture is switched to the plugin culture only while InitializeComponent
        /// runs, so that the resource manager loads texts for that culture; the caller's culture is
        /// then restored.
        /// </summary>
        private void Init()
        {
            System.Globalization.CultureInfo preservedCulture = System.Threading.Thread.CurrentThread.CurrentUICulture;
            System.Threading.Thread.CurrentThread.CurrentUICulture = DocStorage.Instance.PWCulture;
            this.InitializeComponent();
            System.Threading.Thread.CurrentThread.CurrentUICulture = preservedCulture;
            this.m_csState = ColorState.COLOR_STATE_BLACKWHITE;
            this.m_lsState = LayersState.LAYERS_STATE_IGNORE;
            this.m_isState = ImportUnitsState.IMPORT_UNITS_STATE_AUTO;
            this.m_bIsLink = false;
            this.m_oDoc = null;
            this.m_bDisableManualPositioning = false;
            this.m_positions = new Dictionary<RadioButton, int>();
        }

        /// <summary>
        /// Fills the place-at list from the semicolon-separated string, skipping empty entries, and
        /// preselects the entry that matches the active view's name. For example, "Level 1;;Level
        /// 2" with active view "Level 2" gives two items with index 1 selected. If construction
        /// throws, the finally block disposes the partly built form.
        /// </summary>
        public RevitAttachCADOptionDLG(DsDocument oDocToAttach, string sPlaceAtItems, bool bIsLink, bool bDisableManualPositioning)
        {
            bool bSucceeded = false;
            try
            {
                this.Init();
                this.m_oDoc = oDocToAttach;
                this.m_bIsLink = bIsLink;
                this.m_bDisableManualPositioning = bDisableManualPositioning;
                if (!string.IsNullOrEmpty(sPlaceAtItems))
                {
                    String[] values = sPlaceAtItems.Split(';');
                    for (int i = 0; i < values.Length; ++i)
                    {
                        String value = values[i];
                        if (!string.IsNullOrEmpty(value))
                            this.cmbPlaceAt.Items.Add(value);
                    }
                }
                int resId = 0;
                UIDocument uidoc = RevitPlugin.Instance.GetUIApplication().ActiveUIDocument;
                if (uidoc != null && uidoc.ActiveView != null)
                {
                    String viewName = uidoc.ActiveView.Name;
                    if (!string.IsNullOrEmpty(viewName))
                    {
                        // IndexOf returns -1 when the active view is not in the list, so the
                        // selection falls back to the first entry.
                        resId = this.cmbPlaceAt.Items.IndexOf(viewName);
                        resId = resId >= 0 ? resId : 0;
                    }
                }
                // Assigning index 0 to an empty combo box would throw, so the selection is set
                // only when there are items.
                if (this.cmbPlaceAt.Items.Count > 0)
                    this.cmbPlaceAt.SelectedIndex = resId;

                bSucceeded = true;
            }
            finally
            {
                if (!bSucceeded)
                    base.Dispose(true);
            }
        }

        /// <summary>
        /// This constructor leaves m_oDoc null, so the Load handler closes the form at once and
        /// ShowAttachCADLinkDialog returns without showing it.
        /// </summary>
        public RevitAttachCADOptionDLG()
        {
            bool bSucceeded = false;
            try
            {
                this.Init();

                bSucceeded = true;
            }
            finally
            {
                if (!bSucceeded)
                    base.Dispose(true);
            }
        }

        private void DisposeComponents()
        {
            System.ComponentModel.IContainer container = this.components;
            if (container != null)
                container.Dispose();
        }

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(RevitAttachCADOptionDLG));
            this.grpPositioning = new System.Windows.Forms.GroupBox();
            this.rbtManualCenter = new System.Windows.Forms.RadioButton();
            this.rbtManualBasePoint = new System.Windows.Forms.RadioButton();
            this.rbtManualOrigin = new System.Windows.Forms.RadioButton();
            this.rbtAutoOriginToOrigin = new System.Windows.Forms.RadioButton();
            this.rbtAutoBySharedCoordinates = new System.Windows.Forms.RadioButton();
            this.rbtAutoCenterToCenter = new System.Windows.Forms.RadioButton();
            this.btnCancel = new System.Windows.Forms.Button();
            this.btnOpen = new System.Windows.Forms.Button();
            this.txtFileName = new System.Windows.Forms.TextBox();
            this.lblSelectFile = new System.Windows.Forms.Label();
            this.cmbColors = new System.Windows.Forms.ComboBox();
            this.lblColors = new System.Windows.Forms.Label();
            this.lblLayers = new System.Windows.Forms.Label();
            this.cmbLayers = new System.Windows.Forms.ComboBox();
            this.lblImportUnits = new System.Windows.Forms.Label();
            this.cmbImportUnits = new System.Windows.Forms.ComboBox();
            this.txtCustomFactor = new System.Windows.Forms.TextBox();
            this.chbCurrentViewOnly = new System.Windows.Forms.CheckBox();
            this.lblPlaceAt = new System.Windows.Forms.Label();
            this.cmbPlaceAt = new System.Windows.Forms.ComboBox();
            this.chbOrientToView = new System.Windows.Forms.CheckBox();
            this.chbCorrectLines = new System.Windows.Forms.CheckBox();
            this.grpPositioning.SuspendLayout();
            this.SuspendLayout();
            // 
            // grpPositioning
            // 
            resources.ApplyResources(this.grpPositioning, "grpPositioning");
            this.grpPositioning.Controls.Add(this.rbtManualCenter);
            this.grpPositioning.Controls.Add(this.rbtManualBasePoint);
            this.grpPositioning.Controls.Add(this.rbtManualOrigin);
            this.grpPositioning.Controls.Add(this.rbtAutoOriginToOrigin);
            this.grpPositioning.Controls.Add(this.rbtAutoBySharedCoordinates);
            this.grpPositioning.Controls.Add(this.rbtAutoCenterToCenter);
            this.grpPositioning.Name = "grpPositioning";
            this.grpPositioning.TabStop = false;
            // 
            // rbtManualCenter
            // 
            resources.ApplyResources(this.rbtManualCenter, "rbtManualCenter");
            this.rbtManualCenter.Name = "rbtManualCenter";
            this.rbtManualCenter.UseVisualStyleBackColor = true;
            // 
            // rbtManualBasePoint
            // 
            resources.ApplyResources(this.rbtManualBasePoint, "rbtManualBasePoint");
            this.rbtManualBasePoint.Name = "rbtManualBasePoint";
            this.rbtManualBasePoint.UseVisualStyleBackColor = true;
            // 
            // rbtManualOrigin
            // 
            resources.ApplyResources(this.rbtManualOrigin, "rbtManualOrigin");
            this.rbtManualOrigin.Name = "rbtManualOrigin";
            this.rbtManualOrigin.UseVisualStyleBackColor = true;
            // 
            // rbtAutoOriginToOrigin
            // 
            resources.ApplyResources(this.rbtAutoOriginToOrigin, "rbtAutoOriginToOrigin");
            this.rbtAutoOriginToOrigin.Name = "rbtAutoOriginToOrigin";
            this.rbtAutoOriginToOrigin.UseVisualStyleBackColor = true;
            // 
            // rbtAutoBySharedCoordinates
            // 
            resources.ApplyResources(this.rbtAutoBySharedCoordinates, "rbtAutoBySharedCoordinates");
            this.rbtAutoBySharedCoordinates.Name = "rbtAutoBySharedCoordinates";
            this.rbtAutoBySharedCoordinates.UseVisualStyleBackColor = true;
            // 
            // rbtAutoCenterToCenter
            // 
            resources.ApplyResources(this.rbtAutoCenterToCenter, "rbtAutoCenterToCenter");
            this.rbtAutoCenterToCenter.Checked = true;
            this.rbtAutoCenterToCenter.Name = "rbtAutoCenterToCenter";
            this.rbtAutoCenterToCenter.TabStop = true;
            this.rbtAutoCenterToCenter.UseVisualStyleBackColor = true;
            // 
            // btnCancel
            // 
            resources.ApplyResources(this.btnCancel, "btnCancel");
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOpen
            // 
            resources.ApplyResources(this.btnOpen, "btnOpen");
            this.btnOpen.Name = "btnOpen";
            this.btnOpen.UseVisualStyleBackColor = true;
            this.btnOpen.Click += new System.EventHandler(this.btnOpen_Click);
            // 
            // txtFileName
            // 
            resources.ApplyResources(this.txtFileName, "txtFileName");
            this.txtFileName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtFileName.Name = "txtFileName";
            this.txtFileName.ReadOnly = true;
            // 
            // lblSelectFile
            // 
            resources.ApplyResources(this.lblSelectFile, "lblSelectFile");
            this.lblSelectFile.Name = "lblSelectFile";
            // 
            // cmbColors
            // 
            this.cmbColors.DisplayMember = "1";
            this.cmbColors.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbColors.FormattingEnabled = true;
            this.cmbColors.Items.AddRange(new object[] {
            resources.GetString("cmbColors.Items"),
            resources.GetString("cmbColors.Items1"),
            resources.GetString("cmbColors.Items2")});
            resources.ApplyResources(this.cmbColors, "cmbColors");
            this.cmbColors.Name = "cmbColors";
            this.cmbColors.SelectedIndexChanged += new System.EventHandler(this.cmbColors_SelectedIndexChanged);
            // 
            // lblColors
            // 
            resources.ApplyResources(this.lblColors, "lblColors");
            this.lblColors.Name = "lblColors";
            // 
            // lblLayers
            // 
            resources.ApplyResources(this.lblLayers, "lblLayers");
            this.lblLayers.Name = "lblLayers";
            // 
            // cmbLayers
            // 
            this.cmbLayers.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbLayers.FormattingEnabled = true;
            this.cmbLayers.Items.AddRange(new object[] {
            resources.GetString("cmbLayers.Items"),
            resources.GetString("cmbLayers.Items1"),
            resources.GetString("cmbLayers.Items2")});
            resources.ApplyResources(this.cmbLayers, "cmbLayers");
            this.cmbLayers.Name = "cmbLayers";
            this.cmbLayers.SelectedIndexChanged += new System.EventHandler(this.cmbLayers_SelectedIndexChanged);
            // 
            // lblImportUnits
            // 
            resources.ApplyResources(this.lblImportUnits, "lblImportUnits");
            this.lblImportUnits.Name = "lblImportUnits";
            // 
            // cmbImportUnits
            // 
            this.cmbImportUnits.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbImportUnits.FormattingEnabled = true;
            this.cmbImportUnits.Items.AddRange(new object[] {
            resources.GetString("cmbImportUnits.Items"),
            resources.GetString("cmbImportUnits.Items1"),
            resources.GetString("cmbImportUnits.Items2"),
            resources.GetString("cmbImportUnits.Items3"),
            resources.GetString("cmbImportUnits.Items4"),
            resources.GetString("cmbImportUnits.Items5"),
            resources.GetString("cmbImportUnits.Items6"),
            resources.GetString("cmbImportUnits.Items7")});
            resources.ApplyResources(this.cmbImportUnits, "cmbImportUnits");
            this.cmbImportUnits.Name = "cmbImportUnits";
            this.cmbImportUnits.SelectedIndexChanged += new System.EventHandler(this.cmbImportUnits_SelectedIndexChanged);
            // 
            // txtCustomFactor
            // 
            resources.ApplyResources(this.txtCustomFactor, "txtCustomFactor");
            this.txtCustomFactor.Name = "txtCustomFactor";
            this.txtCustomFactor.TextChanged += new System.EventHandler(this.txtCustomFactor_TextChanged);
            // 
            // chbCurrentViewOnly
            // 
            resources.ApplyResources(this.chbCurrentViewOnly, "chbCurrentViewOnly");
            this.chbCurrentViewOnly.Name = "chbCurrentViewOnly";
            this.chbCurrentViewOnly.UseVisualStyleBackColor = true;
            this.chbCurrentViewOnly.CheckedChanged += new System.EventHandler(this.chbCurrentViewOnly_CheckedChanged);
            // 
            // lblPlaceAt
            // 
            resources.ApplyResources(this.lblPlaceAt, "lblPlaceAt");
            this.lblPlaceAt.Name = "lblPlaceAt";
            // 
            // cmbPlaceAt
            // 
            this.cmbPlaceAt.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbPlaceAt.FormattingEnabled = true;
            resources.ApplyResources(this.cmbPlaceAt, "cmbPlaceAt");
            this.cmbPlaceAt.Name = "cmbPlaceAt";
            this.cmbPlaceAt.SelectedIndexChanged += new System.EventHandler(this.cmbPlaceAt_SelectedIndexChanged);
            // 
            // chbOrientToView
            // 
            resources.ApplyResources(this.chbOrientToView, "chbOrientToView");
            this.chbOrientToView.Checked = true;
            this.chbOrientToView.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chbOrientToView.Name = "chbOrientToView";
            this.chbOrientToView.UseVisualStyleBackColor = true;
            // 
            // chbCorrectLines
            // 
            resources.ApplyResources(this.chbCorrectLines, "chbCorrectLines");
            this.chbCorrectLines.Checked = true;
            this.chbCorrectLines.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chbCorrectLines.Name = "chbCorrectLines";
            this.chbCorrectLines.UseVisualStyleBackColor = true;
            // 
            // RevitAttachCADOptionDLG
            // 
            this.AcceptButton = this.btnOpen;
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnCancel;
            this.ControlBox = false;
            this.Controls.Add(this.chbCorrectLines);
            this.Controls.Add(this.chbOrientToView);
            this.Controls.Add(this.cmbPlaceAt);
            this.Controls.Add(this.lblPlaceAt);
            this.Controls.Add(this.chbCurrentViewOnly);
            this.Controls.Add(this.txtCustomFactor);
            this.Controls.Add(this.cmbImportUnits);
            this.Controls.Add(this.lblImportUnits);
            this.Controls.Add(this.cmbLayers);
            this.Controls.Add(this.lblLayers);
            this.Controls.Add(this.lblColors);
            this.Controls.Add(this.cmbColors);
            this.Controls.Add(this.grpPositioning);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnOpen);
            this.Controls.Add(this.txtFileName);
            this.Controls.Add(this.lblSelectFile);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "RevitAttachCADOptionDLG";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.Load += new System.EventHandler(this.RevitAttachCADOptionDLG_Load);
            this.grpPositioning.ResumeLayout(false);
            this.grpPositioning.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #region Event Handling

        /// <summary>
        /// With no document, the form closes immediately. Otherwise, setting the combo indices
        /// fires their SelectedIndexChanged handlers, so the color state becomes (ColorState)1
        /// rather than the default set in Init.
        /// </summary>
        private void RevitAttachCADOptionDLG_Load(object sender, EventArgs e)
        {
            if (this.m_oDoc == null)
            {
                this.Close();
            }
            else
            {
                this.btnOpen.Enabled = true;
                this.txtFileName.Text = this.m_oDoc.AppFilePath;
                this.txtFileName.Select(0, 0);
                this.cmbColors.SelectedIndex = 1;
                this.cmbLayers.SelectedIndex = 0;
                this.cmbImportUnits.SelectedIndex = 0;
                if (!this.m_bIsLink)
                {
                    this.Text = LocalizedStrings.ImportCADOptions;
                    this.lblSelectFile.Text = LocalizedStrings.ImportCADOptionsText;
                }
                // Codes follow the order of addition: center-to-center is 0 and origin-to-origin
                // is 1, shared coordinates is 2 only for a link, and the manual modes continue
                // from i. A link with manual positioning allowed gives manual origin 3, base point
                // 4 and center 5. An import gives 2, 3 and 4. When manual positioning is disabled,
                // the manual buttons are left out.
                this.m_positions.Add(this.rbtAutoCenterToCenter, 0);
                int i = 2;
                this.m_positions.Add(this.rbtAutoOriginToOrigin, 1);
                if (this.m_bIsLink)
                {
                    i = 3;
                    this.m_positions.Add(this.rbtAutoBySharedCoordinates, 2);
                }
                if (!this.m_bDisableManualPositioning)
                {
                    this.m_positions.Add(this.rbtManualOrigin, i++);
                }
                if (!this.m_bDisableManualPositioning)
                {
                    this.m_positions.Add(this.rbtManualBasePoint, i++);
                }
                if (!this.m_bDisableManualPositioning)
                    this.m_positions.Add(this.rbtManualCenter, i);
                // Only the mapped buttons are enabled here; buttons outside the map keep whatever
                // state the designer resources give them.
                Dictionary<RadioButton, int>.KeyCollection.Enumerator enumerator = this.m_positions.Keys.GetEnumerator();
                if (enumerator.MoveNext())
                {
                    do
                    {
                        enumerator.Current.Enabled = true;
                    }
                    while (enumerator.MoveNext());
                }
            }
        }

        private void txtCustomFactor_TextChanged(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Limiting the attachment to the current view makes the place-at choice and the
        /// orient-to-view option inapplicable, so both are disabled while the box is checked.
        /// </summary>
        private void chbCurrentViewOnly_CheckedChanged(object sender, EventArgs e)
        {
            this.cmbPlaceAt.Enabled = !this.chbCurrentViewOnly.Checked;
            this.chbOrientToView.Enabled = !this.chbCurrentViewOnly.Checked;
        }

        /// <summary>
        /// Reports OK only when a document is present, so ShowAttachCADLinkDialog keeps the
        /// document only in that case.
        /// </summary>
        private void btnOpen_Click(object sender, EventArgs e)
        {
            if (this.m_oDoc != null)
                this.m_ErrStatus = ErrStatus.OK;
            else
                this.m_ErrStatus = ErrStatus.Fail;
            this.Close();
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            this.m_ErrStatus = ErrStatus.Cancel;
            this.Close();
        }

        /// <summary>
        /// Index 7, the last units item, is the custom mode, and only that mode enables the
        /// scale-factor box.
        /// </summary>
        private void cmbImportUnits_SelectedIndexChanged(object sender, EventArgs e)
        {
            this.txtCustomFactor.Enabled = this.cmbImportUnits.SelectedIndex == 7;
            this.m_isState = (ImportUnitsState)this.cmbImportUnits.SelectedIndex;
        }

        private void cmbLayers_SelectedIndexChanged(object sender, EventArgs e)
        {
            this.m_lsState = (LayersState)this.cmbLayers.SelectedIndex;
        }

        private void cmbPlaceAt_SelectedIndexChanged(object sender, EventArgs e)
        {
        }

        private void cmbColors_SelectedIndexChanged(object sender, EventArgs e)
        {
            this.m_csState = (ColorState)this.cmbColors.SelectedIndex;
        }
        #endregion

        #region Getters
        public ColorState GetColorState()
        {
            return this.m_csState;
        }

        public LayersState GetLayerState()
        {
            return this.m_lsState;
        }

        public ImportUnitsState GetImportUnitsState()
        {
            return this.m_isState;
        }

        /// <summary>
        /// Walks the mapped buttons until one is checked and returns its code. The check is tested
        /// again after the loop because the loop also ends when the buttons run out. It returns 0
        /// when no mapped button is checked, which is the same code as center-to-center.
        /// </summary>
        public int GetPositioningState()
        {
            Dictionary<RadioButton, int>.KeyCollection.Enumerator enumerator = this.m_positions.Keys.GetEnumerator();
            if (enumerator.MoveNext())
            {
                RadioButton radioButton;
                do
                {
                    radioButton = enumerator.Current;
                }
                while (!radioButton.Checked && enumerator.MoveNext());
                if (radioButton.Checked)
                    return this.m_positions[radioButton];
            }
            return 0;
        }

        /// <summary>
        /// Returns -1 when the place-at list is empty.
        /// </summary>
        public int GetPlaceAtIndex()
        {
            return this.cmbPlaceAt.SelectedIndex;
        }

        public bool IsOrientToView()
        {
            return this.chbOrientToView.Checked;
        }

        public bool IsCurrentViewOnly()
        {
            return this.chbCurrentViewOnly.Checked;
        }

        public void SetCurrentViewOnlyState(bool bChecked)
        {
            this.chbCurrentViewOnly.Checked = bChecked;
        }

        public bool IsCorrectLines()
        {
            return this.chbCorrectLines.Checked;
        }

        public void SetCorrectLinesState(bool bChecked)
        {
            this.chbCorrectLines.Checked = bChecked;
        }

        /// <summary>
        /// Returns the raw text without parsing; it applies only when the custom units item (index
        /// 7) is selected.
        /// </summary>
        public string ScaleFactor()
        {
            return this.txtCustomFactor.Text;
        }

        /// <summary>
        /// Retrieves the resulting document
        /// </summary>
        public DsDocument ResultDoc()
        {
            return this.m_oDoc;
        }
        #endregion

        /// <summary>
        /// With no document, returns the current status without showing anything. Otherwise, the
        /// dialog is shown modally, owned by the Revit window. Any outcome other than OK closes the
        /// document and clears the field, so ResultDoc then returns null.
        /// </summary>
        public ErrStatus ShowAttachCADLinkDialog()
        {
            if (this.m_oDoc == null)
                return this.m_ErrStatus;

            ShowDialog(RevitPlugin.Instance.GetAppWindow());
            if (this.m_ErrStatus != ErrStatus.OK)
            {
                DsDocument doc = this.m_oDoc;
                if (doc != null)
                {
                    doc.Close();
                    this.m_oDoc = null;
                }
            }
            return this.m_ErrStatus;
        }

        /// <summary>
        /// Disposes the designer container first; the finally block ensures the base form is
        /// disposed even if that throws.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                try
                {
                    this.DisposeComponents();
                }
                finally
                {
                    base.Dispose(true);
                }
            }
            else
                base.Dispose(false);
        }
    }

}
