/*
 * Collects how a CAD document should be attached or imported: positioning mode, colors, layers,
 * import units with an optional custom factor, placement level and view options. The constructor
 * builds the layout under the storage culture and sets default states. Load fills in the file path
 * and selects the first entry of each combo, which fires the change handlers that copy each
 * selection into its state field. The caller runs ShowAttachCADLinkDialog and then reads the
 * getters. Any status other than Ok closes the document and clears it, so ResultDoc then returns
 * null.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

namespace PWRevitIntegr
{
	/// <summary>
	/// Summary description for RevitAttachCADOptionDLG.
	/// </summary>
	public class RevitAttachCADOptionDLG : System.Windows.Forms.Form
	{
		private System.Windows.Forms.GroupBox grpPositioning;
		private System.Windows.Forms.RadioButton rbtManualCenter;
		private System.Windows.Forms.RadioButton rbtManualBasePoint;
		private System.Windows.Forms.RadioButton rbtManualOrigin;
		private System.Windows.Forms.RadioButton rbtAutoOriginToOrigin;
		private System.Windows.Forms.RadioButton rbtAutoBySharedCoordinates;
		private System.Windows.Forms.RadioButton rbtAutoCenterToCenter;
		private System.Windows.Forms.Button btnCancel;
		private System.Windows.Forms.Button btnOpen;
		private System.Windows.Forms.TextBox txtFileName;
		private System.Windows.Forms.Label lblSelectFile;
		private System.Windows.Forms.ComboBox cmbColors;
		private System.Windows.Forms.Label lblColors;
		private System.Windows.Forms.Label lblLayers;
		private System.Windows.Forms.ComboBox cmbLayers;
		private System.Windows.Forms.Label lblImportUnits;
		private System.Windows.Forms.ComboBox cmbImportUnits;
		private System.Windows.Forms.TextBox txtCustomFactor;
		private System.Windows.Forms.CheckBox chbCurrentViewOnly;
		private System.Windows.Forms.Label lblPlaceAt;
		private System.Windows.Forms.ComboBox cmbPlaceAt;
		private System.Windows.Forms.CheckBox chbOrientToView;

		/// <summary>
		/// Each state field mirrors one group of controls and is updated by that group's change
		/// handler, so the getters return it without reading the controls.
		/// </summary>
		private PositioningState m_psState;
		private ColorState m_csState;
		private LayersState m_lsState;
		private ImportUnitsState m_isState;
		/// <summary>
		/// Only the Open and Cancel handlers set this. ShowAttachCADLinkDialog returns it and uses
		/// it to decide whether the document is kept.
		/// </summary>
		private DocumentStorage.ErrStatus m_ErrStatus;
		private DocumentStorage.DsDocument m_oDoc;
		private bool m_bIsLink;

		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

        	/// <summary>
        	/// bDisableManualPositioning greys out the three manual positioning buttons, and
        	/// sPlaceAtItems is a semicolon-separated list that becomes the place-at choices.
        	/// </summary>
        	public RevitAttachCADOptionDLG(DocumentStorage.DsDocument oDocToAttach, string sPlaceAtItems, Boolean bIsLink, Boolean bDisableManualPositioning)
		{
			try
			{
				System.Globalization.CultureInfo theCurrentCulture = System.Threading.Thread.CurrentThread.CurrentUICulture;
				// The UI culture is switched only around InitializeComponent so the resource
				// manager loads captions for the storage culture; the caller's culture is then
				// restored.
				System.Threading.Thread.CurrentThread.CurrentUICulture = (System.Globalization.CultureInfo)DocumentStorage.DocStorage.Instance.PWCulture;
				//
				// Required for Windows Form Designer support
				//
				InitializeComponent();
				System.Threading.Thread.CurrentThread.CurrentUICulture = theCurrentCulture;
				m_psState = PositioningState.eAutoCenterToCenter;
				m_csState = ColorState.eBlackAndWhite;
				m_lsState = LayersState.eAllLayers;
				m_isState = ImportUnitsState.eAutoDetect;
				m_oDoc = oDocToAttach;
				m_bIsLink = bIsLink;
				rbtManualCenter.Enabled = !bDisableManualPositioning;
				rbtManualBasePoint.Enabled = !bDisableManualPositioning;
				rbtManualOrigin.Enabled = !bDisableManualPositioning;

				// Empty segments are skipped, so "A;;B;" yields two items, A and B, with A
				// preselected. A null or empty list leaves the combo empty, and GetPlaceAtIndex
				// then returns -1.
				if(!String.IsNullOrEmpty(sPlaceAtItems))
				{
					string[] cPlaceAtParts = sPlaceAtItems.Split(';');

					string sPlaceAtPart;

					for(int i=0;i<cPlaceAtParts.Length;++i)
					{
						sPlaceAtPart = cPlaceAtParts[i];

						if(!String.IsNullOrEmpty(sPlaceAtPart))
						{
							cmbPlaceAt.Items.Add(sPlaceAtPart);
						}
					}

					if(cmbPlaceAt.Items.Count > 0)
						cmbPlaceAt.SelectedIndex = 0;
				}
			}
			catch
			{
				// Releases any controls already created before the exception is passed on.
				Dispose(true);
				throw;
			}
		}

		/// <summary>
		/// This form has no document, so Load closes it at once and ShowAttachCADLinkDialog returns
		/// without showing it.
		/// </summary>
		public RevitAttachCADOptionDLG()
		{
			try
			{
				System.Globalization.CultureInfo theCurrentCulture = System.Threading.Thread.CurrentThread.CurrentUICulture;
				System.Threading.Thread.CurrentThread.CurrentUICulture = (System.Globalization.CultureInfo)DocumentStorage.DocStorage.Instance.PWCulture;

				//
				// Required for Windows Form Designer support
				//
				InitializeComponent();
				System.Threading.Thread.CurrentThread.CurrentUICulture = theCurrentCulture;
				m_psState = PositioningState.eAutoCenterToCenter;
				m_csState = ColorState.eBlackAndWhite;
				m_lsState = LayersState.eAllLayers;
				m_isState = ImportUnitsState.eAutoDetect;
				m_bIsLink = false;
			}
			catch
			{
				Dispose(true);
				throw;
			}
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}

            base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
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
			this.rbtManualCenter.CheckedChanged += new System.EventHandler(this.rbtManualCenter_CheckedChanged);
			// 
			// rbtManualBasePoint
			// 
			resources.ApplyResources(this.rbtManualBasePoint, "rbtManualBasePoint");
			this.rbtManualBasePoint.Name = "rbtManualBasePoint";
			this.rbtManualBasePoint.UseVisualStyleBackColor = true;
			this.rbtManualBasePoint.CheckedChanged += new System.EventHandler(this.rbtManualBasePoint_CheckedChanged);
			// 
			// rbtManualOrigin
			// 
			resources.ApplyResources(this.rbtManualOrigin, "rbtManualOrigin");
			this.rbtManualOrigin.Name = "rbtManualOrigin";
			this.rbtManualOrigin.UseVisualStyleBackColor = true;
			this.rbtManualOrigin.CheckedChanged += new System.EventHandler(this.rbtManualOrigin_CheckedChanged);
			// 
			// rbtAutoOriginToOrigin
			// 
			resources.ApplyResources(this.rbtAutoOriginToOrigin, "rbtAutoOriginToOrigin");
			this.rbtAutoOriginToOrigin.Name = "rbtAutoOriginToOrigin";
			this.rbtAutoOriginToOrigin.UseVisualStyleBackColor = true;
			this.rbtAutoOriginToOrigin.CheckedChanged += new System.EventHandler(this.rbtAutoOriginToOrigin_CheckedChanged);
			// 
			// rbtAutoBySharedCoordinates
			// 
			resources.ApplyResources(this.rbtAutoBySharedCoordinates, "rbtAutoBySharedCoordinates");
			this.rbtAutoBySharedCoordinates.Name = "rbtAutoBySharedCoordinates";
			this.rbtAutoBySharedCoordinates.UseVisualStyleBackColor = true;
			this.rbtAutoBySharedCoordinates.CheckedChanged += new System.EventHandler(this.rbtAutoBySharedCoordinates_CheckedChanged);
			// 
			// rbtAutoCenterToCenter
			// 
			resources.ApplyResources(this.rbtAutoCenterToCenter, "rbtAutoCenterToCenter");
			this.rbtAutoCenterToCenter.Checked = true;
			this.rbtAutoCenterToCenter.Name = "rbtAutoCenterToCenter";
			this.rbtAutoCenterToCenter.TabStop = true;
			this.rbtAutoCenterToCenter.UseVisualStyleBackColor = true;
			this.rbtAutoCenterToCenter.CheckedChanged += new System.EventHandler(this.rbtAutoCenterToCenter_CheckedChanged);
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
			this.chbOrientToView.Name = "chbOrientToView";
			this.chbOrientToView.UseVisualStyleBackColor = true;
			// 
			// RevitAttachCADOptionDLG
			// 
			this.AcceptButton = this.btnOpen;
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.CancelButton = this.btnCancel;
			this.ControlBox = false;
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
        #endregion

        	/// <summary>
        	/// Checks the buttons in a fixed order and stores the first one that is checked. All
        	/// six handlers call it, and it reads the current Checked values rather than the
        	/// sender. It therefore ends in the same state whether the unchecked or the newly
        	/// checked button raises its event first. If no button is checked, the state is left
        	/// unchanged.
        	/// </summary>
        	private void ValidatePositioningRadioBTNState()
		{
			if(rbtAutoCenterToCenter.Checked == true)
			{
				m_psState = PositioningState.eAutoCenterToCenter;
			}
			else if(rbtAutoOriginToOrigin.Checked == true)
			{
				m_psState = PositioningState.eAutoOriginToOrigin;
			}
			else if(rbtAutoBySharedCoordinates.Checked == true)
			{
				m_psState = PositioningState.eAutoBySharedCoordinates;
			}
			else if(rbtManualCenter.Checked == true)
			{
				m_psState = PositioningState.eManualCenter;
			}
			else if(rbtManualBasePoint.Checked == true)
			{
				m_psState = PositioningState.eManualBasePoint;
			}
			else if(rbtManualOrigin.Checked == true)
			{
				m_psState = PositioningState.eManualOrigin;
			}
		}

		private void rbtAutoCenterToCenter_CheckedChanged(object sender, System.EventArgs e)
		{
			ValidatePositioningRadioBTNState();
		}

		private void rbtAutoOriginToOrigin_CheckedChanged(object sender, System.EventArgs e)
		{
			ValidatePositioningRadioBTNState();
		}

		private void rbtAutoBySharedCoordinates_CheckedChanged(object sender, System.EventArgs e)
		{
			ValidatePositioningRadioBTNState();
		}

		private void rbtManualOrigin_CheckedChanged(object sender, System.EventArgs e)
		{
			ValidatePositioningRadioBTNState();
		}

		private void rbtManualBasePoint_CheckedChanged(object sender, System.EventArgs e)
		{
			ValidatePositioningRadioBTNState();
		}

		private void rbtManualCenter_CheckedChanged(object sender, System.EventArgs e)
		{
			ValidatePositioningRadioBTNState();
		}

		private void RevitAttachCADOptionDLG_Load(object sender, System.EventArgs e)
		{
			// Without a document there is nothing to attach, so the form closes before the user
			// can choose anything.
			if(null == m_oDoc)
			{
				// stay away from any processsing
				Close();
				return;
			}

			btnOpen.Enabled = true;

			txtFileName.Text = m_oDoc.AppFilePath;
			txtFileName.Select(0, 0);

			// Setting each index raises SelectedIndexChanged, which overwrites the constructor
			// defaults with the states that match index 0.
			cmbColors.SelectedIndex = 0;
			cmbLayers.SelectedIndex = 0;
			cmbImportUnits.SelectedIndex = 0;
			// A link keeps the captions from resources, while an import swaps in the import title
			// and prompt.
			if(m_bIsLink == false)
			{
				this.Text = DocumentStorage.LocalizedStrings.ImportCADOptions;
				lblSelectFile.Text = DocumentStorage.LocalizedStrings.ImportCADOptionsText;
			}
		}

		private void txtCustomFactor_TextChanged(object sender, System.EventArgs e)
		{
		}

		private void chbCurrentViewOnly_CheckedChanged(object sender, System.EventArgs e)
		{
			// Restricting to the current view disables the place-at and orient-to-view choices,
			// but their values can still be read through the getters.
			cmbPlaceAt.Enabled = chbCurrentViewOnly.Checked != true;
			chbOrientToView.Enabled = chbCurrentViewOnly.Checked != true;
		}

		private void btnOpen_Click(object sender, System.EventArgs e)
		{
			// Ok requires a document. Without one the dialog still closes but reports Error.
			if(null != m_oDoc)
			{
				m_ErrStatus = DocumentStorage.ErrStatus.Ok;
			}
			else
			{
				m_ErrStatus = DocumentStorage.ErrStatus.Error;
			}
			Close();
		}

		private void btnCancel_Click(object sender, System.EventArgs e)
		{
			m_ErrStatus = DocumentStorage.ErrStatus.Cancel;
			Close();
		}

		private void cmbImportUnits_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			// Only the eighth entry, index 7, enables the custom factor box. The index is cast
			// straight to the enum, so the resource order of the eight unit entries must match
			// ImportUnitsState.
			txtCustomFactor.Enabled = (cmbImportUnits.SelectedIndex == 7);
			m_isState = (ImportUnitsState)cmbImportUnits.SelectedIndex;
		}

		private void cmbLayers_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			// The cast relies on the combo's entry order matching LayersState.
			m_lsState = (LayersState)cmbLayers.SelectedIndex;
		}

		private void cmbPlaceAt_SelectedIndexChanged(object sender, System.EventArgs e)
		{
		}

		private void cmbColors_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			// The cast relies on the combo's entry order matching ColorState.
			m_csState = (ColorState)cmbColors.SelectedIndex;
		}
		public ColorState GetColorState()
		{
			return m_csState;
		}

		public LayersState GetLayerState()
		{
			return m_lsState;
		}

		public ImportUnitsState GetImportUnitsState()
		{
			return m_isState;
		}

		public PositioningState GetPositioningState()
		{
			return m_psState;
		}

		public int GetPlaceAtIndex()
		{
			return cmbPlaceAt.SelectedIndex;
		}

		public Boolean IsOrientToView()
		{
			return chbOrientToView.Checked;
		}

		public Boolean IsCurrentViewOnly()
		{
			return chbCurrentViewOnly.Checked;
		}

		/// <summary>
		/// Returns the raw text without parsing it, so it may be empty or non-numeric, and it is
		/// returned whichever unit is selected.
		/// </summary>
		public string ScaleFactor()
		{
			return txtCustomFactor.Text;
		}

		public DocumentStorage.DsDocument ResultDoc()
		{
			return m_oDoc;
		}

		/// <summary>
		/// Returns the current status without showing anything when there is no document. Otherwise
		/// the dialog runs modally, owned by the host application window. Any result other than Ok
		/// closes the document and drops it, so ResultDoc returns null afterwards.
		/// </summary>
		public DocumentStorage.ErrStatus ShowAttachCADLinkDialog()
		{
			if(null == m_oDoc)
			{
				return m_ErrStatus;
			}

			ShowDialog(RevitPlugin.Instance.GetAppWindow());

			if(m_ErrStatus != DocumentStorage.ErrStatus.Ok)
			{
				DocumentStorage.DsDocument oDoc = null;
				oDoc = m_oDoc;
				if(null != oDoc)
				{
					oDoc.Close();
					m_oDoc = null;
				}
			}

			return m_ErrStatus;
		}
	}
}
