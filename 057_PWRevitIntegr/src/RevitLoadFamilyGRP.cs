/*
 * Shows a small modal dialog with three include options (attached details, levels, grids) and Open
 * and Cancel buttons. The caller reads the choices back through the IsInclude getters after the
 * form closes. The constructor loads the designer resources under the plugin's UI culture. Both
 * button handlers close the form and record an outcome in m_ErrStatus. Cancel also calls Close on
 * the held document first, so after a cancel ResultDoc returns a document that has already been
 * told to close.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using System.Threading;
using System.Globalization;

using DS;
using System.Windows.Interop;

namespace PWRevitIntegr
{
    /// <summary>
    /// Summary description for RevitLoadFamilyGRP.
    /// </summary>
    public partial class RevitLoadFamilyGRP : System.Windows.Forms.Form
    {
        #region Windows Form Designer Variables

        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.Button btnOpen;
        private System.Windows.Forms.TextBox txtFileName;
        private System.Windows.Forms.Label lblSelectFile;
        private System.Windows.Forms.CheckBox chbInclAttDetails;
        private System.Windows.Forms.CheckBox chbInclLevels;
        private System.Windows.Forms.CheckBox chbInclGrids;

        private ErrStatus m_ErrStatus;
        private DsDocument m_oDoc;
        private bool m_bIsCurDocFamily;
        #endregion  // Windows Form Designer Variables

        private System.ComponentModel.Container components = null;

        /// <summary>
        /// Constructor for the form
        /// </summary>
        /// 
        public RevitLoadFamilyGRP()
        {
            // The UI culture is swapped only around InitializeComponent so that
            // ComponentResourceManager.ApplyResources picks the text and layout for the plugin's
            // culture. It is then restored so the calling thread keeps its own culture afterwards.
            CultureInfo saveCulture = Thread.CurrentThread.CurrentUICulture;
            Thread.CurrentThread.CurrentUICulture = DocStorage.Instance.PWCulture;

            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();
            Thread.CurrentThread.CurrentUICulture = saveCulture;

        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        /// 
        private void InitializeComponent()
        {
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(RevitLoadFamilyGRP));
			this.btnCancel = new System.Windows.Forms.Button();
			this.btnOpen = new System.Windows.Forms.Button();
			this.txtFileName = new System.Windows.Forms.TextBox();
			this.lblSelectFile = new System.Windows.Forms.Label();
			this.chbInclAttDetails = new System.Windows.Forms.CheckBox();
			this.chbInclLevels = new System.Windows.Forms.CheckBox();
			this.chbInclGrids = new System.Windows.Forms.CheckBox();
			this.SuspendLayout();
			// 
			// btnCancel
			// 
			this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			resources.ApplyResources(this.btnCancel, "btnCancel");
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
			this.txtFileName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			resources.ApplyResources(this.txtFileName, "txtFileName");
			this.txtFileName.Name = "txtFileName";
			this.txtFileName.ReadOnly = true;
			// 
			// lblSelectFile
			// 
			resources.ApplyResources(this.lblSelectFile, "lblSelectFile");
			this.lblSelectFile.Name = "lblSelectFile";
			// 
			// chbInclAttDetails
			// 
			resources.ApplyResources(this.chbInclAttDetails, "chbInclAttDetails");
			this.chbInclAttDetails.Name = "chbInclAttDetails";
			this.chbInclAttDetails.UseVisualStyleBackColor = true;
			// 
			// chbInclLevels
			// 
			resources.ApplyResources(this.chbInclLevels, "chbInclLevels");
			this.chbInclLevels.Name = "chbInclLevels";
			this.chbInclLevels.UseVisualStyleBackColor = true;
			// 
			// chbInclGrids
			// 
			resources.ApplyResources(this.chbInclGrids, "chbInclGrids");
			this.chbInclGrids.Name = "chbInclGrids";
			this.chbInclGrids.UseVisualStyleBackColor = true;
			// 
			// RevitLoadFamilyGRP
			// 
			this.AcceptButton = this.btnOpen;
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.CancelButton = this.btnCancel;
			this.ControlBox = false;
			this.Controls.Add(this.chbInclGrids);
			this.Controls.Add(this.chbInclLevels);
			this.Controls.Add(this.chbInclAttDetails);
			this.Controls.Add(this.btnCancel);
			this.Controls.Add(this.btnOpen);
			this.Controls.Add(this.txtFileName);
			this.Controls.Add(this.lblSelectFile);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "RevitLoadFamilyGRP";
			this.ShowIcon = false;
			this.ShowInTaskbar = false;
			this.ResumeLayout(false);
			this.PerformLayout();

        }
        #endregion  // Windows Form Designer generated code
        
        private void btnOpen_Click(object sender, System.EventArgs e)
        {
            // Open reports OK only when a document is held, otherwise Fail, and it closes the form
            // in both cases.
            m_ErrStatus = (null != m_oDoc) ? ErrStatus.OK : ErrStatus.Fail;

            this.Close();
        }

        private void btnCancel_Click(object sender, System.EventArgs e)
        {
            // The held document is closed before the dialog gives up, so a caller must not treat
            // ResultDoc as open after a cancel. The null-conditional skips this when no document
            // is held.
            m_oDoc?.Close();

            m_ErrStatus = ErrStatus.ES_NotOpen;
            this.Close();
        }

        /// <summary>
        /// These getters read the live check box state, so they are meant to be called once the
        /// dialog has returned.
        /// </summary>
        public bool IsIncludeAttachedDetails()
        {
            return chbInclAttDetails.Checked;
        }

        public bool IsIncludeLevels()
        {
            return chbInclLevels.Checked;
        }

        public bool IsIncludeGrids()
        {
            return chbInclGrids.Checked;
        }

        public bool IsCurDocFamily()
        {
            return m_bIsCurDocFamily;
        }

        public DS.DsDocument ResultDoc()
        {
            return m_oDoc;
        }
    }
}
