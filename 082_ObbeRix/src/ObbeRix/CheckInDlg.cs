/*
 * Collects a user's check-in choices for one document: which check-in action to take, whether to
 * commit, whether to apply to all, and a comment. The constructor builds the designer layout and
 * then replaces the control texts with localized strings from DMPWClient's shared resource
 * manager, and disposes the form if either step throws. Callers set EnableCommit and
 * EnableApplyToAll before showing the dialog, and read Type, DoCommit, ApplyToAll and Comment
 * afterwards. The three action buttons each pass a CheckInType to ExitDialogWithIDOK. The comment
 * tab can copy an earlier comment into the edit box, and under a user setting it enables the
 * check-in buttons only when a comment has been typed.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using WelriLia;

namespace ObbeRix
{
    public partial class CheckInDlg : System.Windows.Forms.Form
    {
        /// <summary>
        /// pDocGuid and parentWnd are only stored here. The type defaults to CHECK_IN, so Type
        /// reports CHECK_IN unless something later changes m_checkInType.
        /// </summary>
        public CheckInDlg(System.ValueType pDocGuid, IWin32Window parentWnd)
        {
            m_docGuid = pDocGuid;
            m_parentWnd = parentWnd;

            // The flag stays false if InitializeComponent or LocalizeControls throws. The finally
            // block then releases the partly built form before the exception leaves the
            // constructor.
            bool initCompleted = false;
            try
            {
                //
                // Required for Windows Form Designer support
                //
                InitializeComponent();

                // Default to simple check in
                m_checkInType = CheckInType.CHECK_IN;


                LocalizeControls();
                initCompleted = true;
            }
            finally
            {
                if (!initCompleted)
                {
                    base.Dispose(true);
                }
            }

        }

 


        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        [System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
        protected override void Dispose( [MarshalAs(UnmanagedType.U1)] bool disposing )
        {
            // The true path runs when Dispose is called explicitly. The try/finally makes sure
            // base.Dispose still runs even if disposing the designer components throws.
            if (disposing)
            {
                try
                {
                    if (components != null)
                    {
                        components.Dispose();
                    }
                }
                finally
                {
                    base.Dispose( disposing );
                }
            }
            else
            {
                // The false path comes from finalization, where the managed components are not
                // touched.
                base.Dispose( disposing );
            }
        }

        #region Windows Form Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager( typeof( CheckInDlg ) );
            this.buttonCancel = new System.Windows.Forms.Button();
            this.buttonFree = new System.Windows.Forms.Button();
            this.checkBoxCommit = new System.Windows.Forms.CheckBox();
            this.buttonCheckIn = new System.Windows.Forms.Button();
            this.buttonUSC = new System.Windows.Forms.Button();
            this.tabControl = new System.Windows.Forms.TabControl();
            this.tabPage1 = new System.Windows.Forms.TabPage();
            this.groupBox = new System.Windows.Forms.GroupBox();
            this.checkBoxApplyToAll = new System.Windows.Forms.CheckBox();
            this.listViewDMaps = new System.Windows.Forms.ListView();
            this.Name = ((System.Windows.Forms.ColumnHeader)(new System.Windows.Forms.ColumnHeader()));
            this.Description = ((System.Windows.Forms.ColumnHeader)(new System.Windows.Forms.ColumnHeader()));
            this.fileName = ((System.Windows.Forms.ColumnHeader)(new System.Windows.Forms.ColumnHeader()));
            this.tabPage2 = new System.Windows.Forms.TabPage();
            this.labelCommentRequired = new System.Windows.Forms.Label();
            this.comboBoxComments = new System.Windows.Forms.ComboBox();
            this.labelPreviousComment = new System.Windows.Forms.Label();
            this.textBoxEditComment = new System.Windows.Forms.TextBox();
            this.labelEnterComment = new System.Windows.Forms.Label();
            this.tabControl.SuspendLayout();
            this.tabPage1.SuspendLayout();
            this.groupBox.SuspendLayout();
            this.tabPage2.SuspendLayout();
            this.SuspendLayout();
            // 
            // buttonCancel
            // 
            this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            resources.ApplyResources( this.buttonCancel, "buttonCancel" );
            this.buttonCancel.Name = "buttonCancel";
            this.buttonCancel.UseVisualStyleBackColor = true;
            // 
            // buttonFree
            // 
            resources.ApplyResources( this.buttonFree, "buttonFree" );
            this.buttonFree.Name = "buttonFree";
            this.buttonFree.UseVisualStyleBackColor = true;
            this.buttonFree.Click += new System.EventHandler( this.buttonFree_Click );
            // 
            // checkBoxCommit
            // 
            resources.ApplyResources( this.checkBoxCommit, "checkBoxCommit" );
            this.checkBoxCommit.Checked = true;
            this.checkBoxCommit.CheckState = System.Windows.Forms.CheckState.Checked;
            this.checkBoxCommit.Name = "checkBoxCommit";
            this.checkBoxCommit.UseVisualStyleBackColor = true;
            // 
            // buttonCheckIn
            // 
            resources.ApplyResources( this.buttonCheckIn, "buttonCheckIn" );
            this.buttonCheckIn.Name = "buttonCheckIn";
            this.buttonCheckIn.UseVisualStyleBackColor = true;
            this.buttonCheckIn.Click += new System.EventHandler( this.buttonCheckIn_Click );
            // 
            // buttonUSC
            // 
            resources.ApplyResources( this.buttonUSC, "buttonUSC" );
            this.buttonUSC.Name = "buttonUSC";
            this.buttonUSC.UseVisualStyleBackColor = true;
            this.buttonUSC.Click += new System.EventHandler( this.buttonUSC_Click );
            // 
            // tabControl
            // 
            this.tabControl.Controls.Add( this.tabPage1 );
            this.tabControl.Controls.Add( this.tabPage2 );
            resources.ApplyResources( this.tabControl, "tabControl" );
            this.tabControl.Name = "tabControl";
            this.tabControl.SelectedIndex = 0;
            // 
            // tabPage1
            // 
            this.tabPage1.Controls.Add( this.groupBox );
            resources.ApplyResources( this.tabPage1, "tabPage1" );
            this.tabPage1.Name = "tabPage1";
            this.tabPage1.UseVisualStyleBackColor = true;
            // 
            // groupBox
            // 
            this.groupBox.Controls.Add( this.checkBoxApplyToAll );
            this.groupBox.Controls.Add( this.listViewDMaps );
            this.groupBox.Controls.Add( this.checkBoxCommit );
            resources.ApplyResources( this.groupBox, "groupBox" );
            this.groupBox.Name = "groupBox";
            this.groupBox.TabStop = false;
            // 
            // checkBoxApplyToAll
            // 
            resources.ApplyResources( this.checkBoxApplyToAll, "checkBoxApplyToAll" );
            this.checkBoxApplyToAll.Name = "checkBoxApplyToAll";
            this.checkBoxApplyToAll.UseVisualStyleBackColor = true;
            // 
            // listViewDMaps
            // 
            this.listViewDMaps.Columns.AddRange( new System.Windows.Forms.ColumnHeader[] {
            this.Name,
            this.Description,
            this.fileName} );
            this.listViewDMaps.FullRowSelect = true;
            resources.ApplyResources( this.listViewDMaps, "listViewDMaps" );
            this.listViewDMaps.Name = "listViewDMaps";
            this.listViewDMaps.UseCompatibleStateImageBehavior = false;
            this.listViewDMaps.View = System.Windows.Forms.View.Details;
            // 
            // Name
            // 
            resources.ApplyResources( this.Name, "Name" );
            // 
            // Description
            // 
            resources.ApplyResources( this.Description, "Description" );
            // 
            // fileName
            // 
            resources.ApplyResources( this.fileName, "fileName" );
            // 
            // tabPage2
            // 
            this.tabPage2.Controls.Add( this.labelCommentRequired );
            this.tabPage2.Controls.Add( this.comboBoxComments );
            this.tabPage2.Controls.Add( this.labelPreviousComment );
            this.tabPage2.Controls.Add( this.textBoxEditComment );
            this.tabPage2.Controls.Add( this.labelEnterComment );
            resources.ApplyResources( this.tabPage2, "tabPage2" );
            this.tabPage2.Name = "tabPage2";
            this.tabPage2.UseVisualStyleBackColor = true;
            // 
            // labelCommentRequired
            // 
            resources.ApplyResources( this.labelCommentRequired, "labelCommentRequired" );
            this.labelCommentRequired.Name = "labelCommentRequired";
            // 
            // comboBoxComments
            // 
            this.comboBoxComments.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxComments.FormattingEnabled = true;
            resources.ApplyResources( this.comboBoxComments, "comboBoxComments" );
            this.comboBoxComments.Name = "comboBoxComments";
            this.comboBoxComments.SelectionChangeCommitted += new System.EventHandler( this.comboBoxComments_SelectionChangeCommitted );
            // 
            // labelPreviousComment
            // 
            resources.ApplyResources( this.labelPreviousComment, "labelPreviousComment" );
            this.labelPreviousComment.Name = "labelPreviousComment";
            // 
            // textBoxEditComment
            // 
            this.textBoxEditComment.AcceptsReturn = true;
            resources.ApplyResources( this.textBoxEditComment, "textBoxEditComment" );
            this.textBoxEditComment.Name = "textBoxEditComment";
            this.textBoxEditComment.TextChanged += new System.EventHandler( this.textBoxEditComment_TextChanged );
            // 
            // labelEnterComment
            // 
            resources.ApplyResources( this.labelEnterComment, "labelEnterComment" );
            this.labelEnterComment.Name = "labelEnterComment";
            // 
            // CheckInDlg
            // 
            this.AcceptButton = this.buttonCheckIn;
            resources.ApplyResources( this, "$this" );
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.buttonCancel;
            this.Controls.Add( this.tabControl );
            this.Controls.Add( this.buttonCancel );
            this.Controls.Add( this.buttonUSC );
            this.Controls.Add( this.buttonFree );
            this.Controls.Add( this.buttonCheckIn );
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.ShowIcon = false;
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.Load += new System.EventHandler( this.CheckInDlg_Load );
            this.Shown += new System.EventHandler( this.CheckInDlg_Shown );
            this.tabControl.ResumeLayout( false );
            this.tabPage1.ResumeLayout( false );
            this.groupBox.ResumeLayout( false );
            this.groupBox.PerformLayout();
            this.tabPage2.ResumeLayout( false );
            this.tabPage2.PerformLayout();
            this.ResumeLayout( false );

        }
        #endregion

        /// <summary>
        /// This, buttonUSC_Click and buttonFree_Click differ only in the CheckInType they pass on:
        /// CHECK_IN, CHECK_IN_USC and UNDO_CHECK_OUT.
        /// </summary>
        private void buttonCheckIn_Click( object sender, EventArgs e )
        {
            ExitDialogWithIDOK( CheckInType.CHECK_IN );
        }

        private void buttonUSC_Click(object sender, EventArgs e)
        {
            ExitDialogWithIDOK( CheckInType.CHECK_IN_USC );
        }

        private void buttonFree_Click(object sender, EventArgs e)
        {
            ExitDialogWithIDOK(CheckInType.UNDO_CHECK_OUT);
        }



        private void comboBoxComments_SelectionChangeCommitted( object sender, EventArgs e )
        {
            // SelectedItem is null when no entry is chosen. The empty-string substitute below then
            // clears the edit box instead of assigning null.
            string newCommentChoice = (string)comboBoxComments.SelectedItem;
            
			if (null == newCommentChoice)
            {
                newCommentChoice = "";
            }
            // Assigning Text raises textBoxEditComment_TextChanged, so a picked comment re-runs
            // the comment-required check. Focus then moves to the box so the picked text can be
            // edited.
            textBoxEditComment.Text = newCommentChoice;
            textBoxEditComment.Focus();

        }

        private void textBoxEditComment_TextChanged( object sender, EventArgs e )
        {
            // The buttons change only when the setting value masked with 32 is nonzero; otherwise
            // their Enabled state is left alone. TextLength counts every character, so "" disables
            // both buttons but a single space enables them. Cancel and the undo-check-out button
            // are never gated.
            if (0 != (Module1.aaApi_GetUserNumericSetting( 252 ) & 32))
            {
                buttonCheckIn.Enabled = (0 < textBoxEditComment.TextLength);
                buttonUSC.Enabled = (0 < textBoxEditComment.TextLength);
            }
        }

        /// <summary>
        /// These texts override the ones that InitializeComponent applied from the form resources.
        /// For that reason this must run after InitializeComponent, as the constructor does.
        /// </summary>
        private void LocalizeControls()
        {
            this.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString( "CheckInDMTitle" );

            this.tabControl.TabPages[0].Text = DMPWClient.LocalizedResourceManager().GetLocalizedString( "CheckInDMGenTab" );

            this.groupBox.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString( "CheckInDMGroup" );
            this.listViewDMaps.Columns[0].Text = DMPWClient.LocalizedResourceManager().GetLocalizedString( "CheckInDMColName" );
            this.listViewDMaps.Columns[1].Text = DMPWClient.LocalizedResourceManager().GetLocalizedString( "CheckInDMColDescription" );
            this.listViewDMaps.Columns[2].Text = DMPWClient.LocalizedResourceManager().GetLocalizedString( "CheckInDMColFName" );

            this.checkBoxCommit.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString( "CheckInDMcbCommit" );
            this.checkBoxApplyToAll.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString( "CheckInDMcbApply" );

            this.buttonCheckIn.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString( "CheckInDMbtnCheckin" );
            this.buttonUSC.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString( "CheckInDMbtnUSC" );
            this.buttonFree.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString( "CheckInDMbtnFree" );
            this.buttonCancel.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString( "CheckInDMbtnCancel" );

            // Texts for the comment tab and its labels are set only when a second tab page exists.
            if (1 < this.tabControl.TabCount)
            {
                this.tabControl.TabPages[1].Text = DMPWClient.LocalizedResourceManager().GetLocalizedString( "CheckInDMCommitTab" );
                this.labelEnterComment.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString( "CheckInDMlabelEnterComment" );
                this.labelPreviousComment.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString( "CheckInDMlabelPreviousComment" );
                this.labelCommentRequired.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString( "CheckInDMlabelCommentRequired" );
            }
        }

        /// <summary>
        /// Setting false both disables and unchecks the commit box, so DoCommit then reads false.
        /// Setting true re-checks it, replacing any earlier user choice. The U1 attributes make the
        /// bool cross to native callers as a single byte.
        /// </summary>
        public bool EnableCommit
        {
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                this.checkBoxCommit.Enabled = value;
                this.checkBoxCommit.Checked = value;
            }
        }

        /// <summary>
        /// This setter hides and disables the box but leaves Checked unchanged, and ApplyToAll
        /// reports Checked whether or not the box is shown.
        /// </summary>
        public bool EnableApplyToAll
        {
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                this.checkBoxApplyToAll.Enabled = value;
                this.checkBoxApplyToAll.Visible = value;
            }
        }

        public bool ApplyToAll
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get { return this.checkBoxApplyToAll.Checked; }
        }

        public  CheckInType Type
        {
            get { return m_checkInType; }
        }



        /// <summary>
        /// The setter changes only Checked, so it can tick a box that EnableCommit has disabled.
        /// </summary>
        public bool DoCommit
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get { return this.checkBoxCommit.Checked; }
            [param: MarshalAs(UnmanagedType.U1)]
            set { this.checkBoxCommit.Checked = value; }
        }

        /// <summary>
        /// Returns the edit box text as typed, including any line breaks, since AcceptsReturn is
        /// set.
        /// </summary>
        public string Comment
        {
            get { return textBoxEditComment.Text; }
        }


        private System.Windows.Forms.Button buttonCancel;
        private System.Windows.Forms.Button buttonFree;
        private System.Windows.Forms.CheckBox checkBoxCommit;
        private System.Windows.Forms.Button buttonCheckIn;
        private System.Windows.Forms.Button buttonUSC;
        private System.Windows.Forms.TabControl tabControl;
        private System.Windows.Forms.TabPage tabPage1;
        private System.Windows.Forms.GroupBox groupBox;
        private System.Windows.Forms.ListView listViewDMaps;
        private System.Windows.Forms.ColumnHeader Name;
        private System.Windows.Forms.ColumnHeader Description;
        private System.Windows.Forms.ColumnHeader fileName;
        private System.Windows.Forms.CheckBox checkBoxApplyToAll;
        private System.Windows.Forms.TabPage tabPage2;
        private System.Windows.Forms.ComboBox comboBoxComments;
        private System.Windows.Forms.Label labelPreviousComment;
        private System.Windows.Forms.TextBox textBoxEditComment;
        private System.Windows.Forms.Label labelEnterComment;
        private System.Windows.Forms.Label labelCommentRequired;

        private System.ComponentModel.Container components;

        /// <summary>
        /// Holds the boxed document GUID that was passed to the constructor.
        /// </summary>
        private System.ValueType m_docGuid;
        private CheckInType m_checkInType;
        private IWin32Window m_parentWnd;
    }
}
