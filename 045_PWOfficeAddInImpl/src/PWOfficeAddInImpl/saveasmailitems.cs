using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Windows.Forms.Design;

namespace PWOfficeAddInImpl
{
    /// <summary>
    /// This form display attachments as Msg files and with chk field for attachment behavior :
    /// checked : set with message filename for attachments  +appareance on the form,
    /// unchecked : use filename of attachment + appareance on the form
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public class SaveAsMailItems : System.Windows.Forms.Form
    {
        static bool lastCheckedState = true;
        #region class members
        /// <summary>
        /// Attchement to be saved are stored as string into it
        /// </summary>
        public System.Windows.Forms.ListBox lbxAttachments;
        /// <summary>
        /// Sets behavior of filename names
        /// </summary>
        public System.Windows.Forms.CheckBox chkDefaultNames;
        private System.Windows.Forms.Label lblAttachments;
        /// <summary>
        /// Ok button
        /// </summary>
        private System.Windows.Forms.Button btnOK;
        /// <summary>
        /// Close form
        /// </summary>
        private System.Windows.Forms.Button btnClose;
        
        private System.ComponentModel.IContainer components = null;

        #endregion


        #region constructor
        /// <summary>
        /// Constructor
        /// </summary>
        public SaveAsMailItems()
        {
            InitializeComponent();
            chkDefaultNames.Checked = lastCheckedState;
        }
        #endregion


        #region event handlers
        // *********************
        // Event handlers
        // *********************
        /// <summary>
        /// Remembers the state of the default names check box
        /// </summary>
        /// <param name="sender">Form object</param>
        /// <param name="e">not used</param>
        private void btnOK_Click(object sender, System.EventArgs e)
        {
            lastCheckedState = chkDefaultNames.Checked;
        }
        #endregion
        #region Windows Form Designer generated code

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            if( disposing )
            {
                if(components != null) components.Dispose();
            }
            base.Dispose( disposing );
        }
       
        /// <summary>
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
              System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SaveAsMailItems));
              this.lblAttachments = new System.Windows.Forms.Label();
              this.btnOK = new System.Windows.Forms.Button();
              this.btnClose = new System.Windows.Forms.Button();
              this.lbxAttachments = new System.Windows.Forms.ListBox();
              this.chkDefaultNames = new System.Windows.Forms.CheckBox();
              this.SuspendLayout();
              // 
              // lblAttachments
              // 
              resources.ApplyResources(this.lblAttachments, "lblAttachments");
              this.lblAttachments.Name = "lblAttachments";
              // 
              // btnOK
              // 
              this.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK;
              resources.ApplyResources(this.btnOK, "btnOK");
              this.btnOK.Name = "btnOK";
              this.btnOK.UseVisualStyleBackColor = true;
              this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
              // 
              // btnClose
              // 
              this.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
              resources.ApplyResources(this.btnClose, "btnClose");
              this.btnClose.Name = "btnClose";
              this.btnClose.UseVisualStyleBackColor = true;
              // 
              // lbxAttachments
              // 
              this.lbxAttachments.FormattingEnabled = true;
              resources.ApplyResources(this.lbxAttachments, "lbxAttachments");
              this.lbxAttachments.Name = "lbxAttachments";
              this.lbxAttachments.SelectionMode = System.Windows.Forms.SelectionMode.MultiSimple;
              // 
              // chkDefaultNames
              // 
              chkDefaultNames.Checked = true;
              chkDefaultNames.CheckState = CheckState.Checked;
              resources.ApplyResources(this.chkDefaultNames, "chkDefaultNames");
              this.chkDefaultNames.Name = "chkDefaultNames";
              this.chkDefaultNames.UseVisualStyleBackColor = true;
              // 
              // SaveAsMailItems
              // 
              resources.ApplyResources(this, "$this");
              this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
              this.Controls.Add(this.chkDefaultNames);
              this.Controls.Add(this.lbxAttachments);
              this.Controls.Add(this.btnClose);
              this.Controls.Add(this.btnOK);
              this.Controls.Add(this.lblAttachments);
              this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
              this.MaximizeBox = false;
              this.MinimizeBox = false;
              this.Name = "SaveAsMailItems";
              this.ShowIcon = false;
              this.ShowInTaskbar = false;
              this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
              this.ResumeLayout(false);

        }
        #endregion
    }
}
