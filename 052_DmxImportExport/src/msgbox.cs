/*
 * A replacement message box with an optional header and footer, scrolling read-only text, an icon
 * panel and three fixed buttons. The static Show overloads build an instance through the full
 * constructor and show it modally. SetButtons reads the standard button captions from User32.dll
 * string resources and maps each MessageBoxButtons value onto the left, middle and right buttons,
 * setting their DialogResult, AcceptButton and CancelButton. SetIcon collapses or fills the icon
 * panel.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;

namespace DmxImportExport
{
	/// <summary>
	/// Summary description for MsgBox.
	/// </summary>
	public class MsgBox : System.Windows.Forms.Form
	{
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.SplitContainer mainSplit;
		private System.Windows.Forms.Button m_midButton;
		private System.Windows.Forms.Button m_rightButton;
		private System.Windows.Forms.SplitContainer upperSplitter;
		private System.Windows.Forms.Label m_footerLabel;
		private System.Windows.Forms.Label m_headerLabel;
		private System.Windows.Forms.Button m_leftButton;
		private System.Windows.Forms.PictureBox m_pictureBox;
		private System.Windows.Forms.RichTextBox m_textLabel;

		/// <summary>
		/// These are string resource IDs inside User32.dll that LoadString reads, so the captions
		/// come from the system rather than from literals.
		/// </summary>
		private const uint OK_CAPTION		= 800;
		private const uint CANCEL_CAPTION	= 801;
		private const uint ABORT_CAPTION	= 802;
		private const uint RETRY_CAPTION	= 803;
		private const uint IGNORE_CAPTION	= 804;
		private const uint YES_CAPTION		= 805;
		private const uint NO_CAPTION		= 806;
		private const uint CLOSE_CAPTION	= 807;
		private const uint HELP_CAPTION		= 808;
		private const uint TRYAGAIN_CAPTION	= 809;
		private const uint CONTINUE_CAPTION	= 810;
		
		[DllImport("user32.dll", CharSet=CharSet.Auto)]
		public static extern int LoadString(IntPtr hInstance, uint uID, StringBuilder lpBuffer, int nBufferMax);

		[DllImport("kernel32")]
		public static extern IntPtr LoadLibrary(string lpFileName);

		public string Header
		{
			get
			{
				return m_headerLabel.Text;
			}
			set
			{
				// A null or empty value only hides the label and leaves its old Text in place, so
				// the getter can still return the previous header.
				if ( value == null || "" == value )
				{
					m_headerLabel.Hide();
				}
				else
				{
					m_headerLabel.Text = value;
					m_headerLabel.Show();
				}
			}
		}

		public string Footer
		{
			get
			{
				return m_footerLabel.Text;
			}
			set
			{
				if ( value == null || "" == value )
				{
					m_footerLabel.Hide();
				}
				else
				{
					m_footerLabel.Text = value;
					m_footerLabel.Show();
				}
			}
		}

		public string Message
		{
			get
			{
				return m_textLabel.Text;
			}
			set
			{
				// Unlike Header and Footer, the message area is never hidden. An empty string
				// leaves a blank text area.
				m_textLabel.Text = value;
			}
		}

		public MsgBox()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
		}

        /// <summary>
        /// The chained this() runs InitializeComponent first, so the controls exist before the
        /// properties below touch them.
        /// </summary>
        public MsgBox(string message, string header, string footer, string title,
			System.Windows.Forms.MessageBoxButtons buttons,
			System.Windows.Forms.MessageBoxIcon icon) : this()
		{
			Text = title;
			Message = message;
			Header = header;
			Footer = footer;
			SetButtons(buttons);
			SetIcon(icon);
		}

		public void SetButtons(System.Windows.Forms.MessageBoxButtons buttons)
		{
			// load the strings

			StringBuilder buf = new StringBuilder(256);
			// The module handle is needed as the hInstance that LoadString reads the caption
			// resources from.
			IntPtr handle = LoadLibrary(Environment.SystemDirectory + "\\User32.dll");

			// "OK" translation
			LoadString(handle, OK_CAPTION, buf, buf.Capacity);
			// One buffer is reused for every caption. ToString copies its current contents, so
			// each string is captured before the next LoadString overwrites it. The 256 capacity
			// limits caption length.
			string okCaption = buf.ToString();

			// "Cancel" translation
			LoadString(handle, CANCEL_CAPTION, buf, buf.Capacity);
			string cancelCaption = buf.ToString();		

			// "Abort" translation
			LoadString(handle, ABORT_CAPTION, buf, buf.Capacity);
			string abortCaption = buf.ToString();

			// "Retry" translation
			LoadString(handle, RETRY_CAPTION, buf, buf.Capacity);
			string retryCaption = buf.ToString();

			// "Ignore" translation
			LoadString(handle, IGNORE_CAPTION, buf, buf.Capacity);
			string ignoreCaption = buf.ToString();

			// "Yes" translation
			LoadString(handle, YES_CAPTION, buf, buf.Capacity);
			string yesCaption = buf.ToString();

			// "No" translation
			LoadString(handle, NO_CAPTION, buf, buf.Capacity);
			string noCaption = buf.ToString();

			// setup the form
			CancelButton = null;
			AcceptButton = null;

			// The buttons never move. A hidden left button leaves its slot empty while the middle
			// and right keep their positions.
			switch ( buttons )
			{
				case System.Windows.Forms.MessageBoxButtons.OKCancel:
					//setup the buttons and form
					m_leftButton.Hide();
					
					m_midButton.Text = okCaption;
					m_midButton.DialogResult = DialogResult.OK;
					m_midButton.Show();

					m_rightButton.Text = cancelCaption;
					m_rightButton.DialogResult = DialogResult.Cancel;
					m_rightButton.Show();
					
					AcceptButton = m_midButton;
					CancelButton = m_rightButton;
					ActiveControl = m_midButton;
					break;

				case System.Windows.Forms.MessageBoxButtons.OK:
					//setup the buttons
					m_leftButton.Hide();
					m_midButton.Hide();

					m_rightButton.Text = okCaption;
					m_rightButton.DialogResult = DialogResult.OK;
					m_rightButton.Show();
					
					// With one button, Enter and Escape both close the form with OK.
					AcceptButton = m_rightButton;
					CancelButton = m_rightButton;
					m_rightButton.Focus();
					break;

				case System.Windows.Forms.MessageBoxButtons.AbortRetryIgnore:
					m_leftButton.Text = abortCaption;
					m_leftButton.DialogResult = DialogResult.Abort;
					m_leftButton.Show();

					m_midButton.Text = retryCaption;
					m_midButton.DialogResult = DialogResult.Retry;
					m_midButton.Show();

					m_rightButton.Text = ignoreCaption;
					m_rightButton.DialogResult = DialogResult.Ignore;
					m_rightButton.Show();

					// No CancelButton is set here, so Escape maps to none of the three results.
					AcceptButton = m_leftButton;
					ActiveControl = m_leftButton;
					break;

				case System.Windows.Forms.MessageBoxButtons.RetryCancel:
					//setup the buttons
					m_leftButton.Hide();
					m_midButton.Text = retryCaption;
					m_midButton.DialogResult = DialogResult.Retry;
					m_midButton.Show();
					
					m_rightButton.Text = cancelCaption;
					m_rightButton.DialogResult = DialogResult.Cancel;
					m_rightButton.Show();
					
					AcceptButton = m_midButton;
					CancelButton = m_rightButton;
					ActiveControl = m_midButton;
					break;
				
				case System.Windows.Forms.MessageBoxButtons.YesNo:
					//setup the buttons
					m_leftButton.Hide();
					m_midButton.Text = yesCaption;
					m_midButton.DialogResult = DialogResult.Yes;
					m_midButton.Show();
					
					m_rightButton.Text = noCaption;
					m_rightButton.DialogResult = DialogResult.No;
					m_rightButton.Show();
					
					AcceptButton = m_midButton;
					ActiveControl = m_midButton;
					break;

				case System.Windows.Forms.MessageBoxButtons.YesNoCancel:
					//setup the buttons
					m_leftButton.Text = yesCaption;
					m_leftButton.DialogResult = DialogResult.Yes;
					m_leftButton.Show();
					
					m_midButton.Text = noCaption;
					m_midButton.DialogResult = DialogResult.No;
					m_midButton.Show();
					
					m_rightButton.Text = cancelCaption;
					m_rightButton.DialogResult = DialogResult.Cancel;
					m_rightButton.Show();
					
					AcceptButton = m_leftButton;
					CancelButton = m_rightButton;
					ActiveControl = m_leftButton;
					break;


				// Any other value leaves the buttons as they were, with no captions set by this
				// method.
				default:
					break;
			}
		}

		public void SetIcon(System.Windows.Forms.MessageBoxIcon icon)
		{
			// Collapsing the icon panel lets the text area take the full width.
			if ( icon == MessageBoxIcon.None )
			{
				upperSplitter.Panel1Collapsed = true;
			}
			else
			{
				upperSplitter.Panel1Collapsed = false;
			}
			// Error, Stop, Information and Warning share values with Hand, Asterisk and
			// Exclamation, so they reach these cases too.
			switch ( icon)
			{
				case MessageBoxIcon.Asterisk: //Information
					m_pictureBox.Image = System.Drawing.SystemIcons.Asterisk.ToBitmap();
					break;

				case MessageBoxIcon.Hand: //Error
					m_pictureBox.Image = System.Drawing.SystemIcons.Error.ToBitmap();
					break;

				case MessageBoxIcon.Exclamation: //Warning
					m_pictureBox.Image = System.Drawing.SystemIcons.Exclamation.ToBitmap();
					break;

				case MessageBoxIcon.Question:
					m_pictureBox.Image = System.Drawing.SystemIcons.Question.ToBitmap();
					break;

				case MessageBoxIcon.None:
					break;
			}
		}

		public static System.Windows.Forms.DialogResult Show(System.Windows.Forms.IWin32Window owner, string message,
			string title, System.Windows.Forms.MessageBoxButtons buttons,
			System.Windows.Forms.MessageBoxIcon icon
			)
		{
			// Null header and footer make those labels hide, leaving only the message text.
			return Show(owner, message,null,null, title, buttons, icon);
		}

        public static System.Windows.Forms.DialogResult Show(System.Windows.Forms.IWin32Window owner, string message,
			string header, string footer, string title, System.Windows.Forms.MessageBoxButtons buttons,
			System.Windows.Forms.MessageBoxIcon icon )
		{
			MsgBox msgBox = new MsgBox(message, header, footer, title, buttons, icon);
			// The call blocks until a button closes the form and returns that button's
			// DialogResult.
			return msgBox.ShowDialog(owner);
		}

		protected override void Dispose( bool disposing )
		{
			if ( disposing )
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
		/// The horizontal mainSplit gives 183 of 226 pixels to the icon and text area and the rest
		/// to the buttons. The upperSplitter's 56-pixel left panel holds the 32x32 icon. The header
		/// and footer dock top and bottom around the filled text box.
		/// </summary>
		private void InitializeComponent()
		{
            this.mainSplit = new System.Windows.Forms.SplitContainer();
            this.upperSplitter = new System.Windows.Forms.SplitContainer();
            this.m_pictureBox = new System.Windows.Forms.PictureBox();
            this.m_textLabel = new System.Windows.Forms.RichTextBox();
            this.m_footerLabel = new System.Windows.Forms.Label();
            this.m_headerLabel = new System.Windows.Forms.Label();
            this.m_leftButton = new System.Windows.Forms.Button();
            this.m_midButton = new System.Windows.Forms.Button();
            this.m_rightButton = new System.Windows.Forms.Button();
            this.mainSplit.Panel1.SuspendLayout();
            this.mainSplit.Panel2.SuspendLayout();
            this.mainSplit.SuspendLayout();
            this.upperSplitter.Panel1.SuspendLayout();
            this.upperSplitter.Panel2.SuspendLayout();
            this.upperSplitter.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.m_pictureBox)).BeginInit();
            this.SuspendLayout();
            // 
            // mainSplit
            // 
            this.mainSplit.Dock = System.Windows.Forms.DockStyle.Fill;
            this.mainSplit.IsSplitterFixed = true;
            this.mainSplit.Location = new System.Drawing.Point(0, 0);
            this.mainSplit.Name = "mainSplit";
            this.mainSplit.Orientation = System.Windows.Forms.Orientation.Horizontal;
            // 
            // mainSplit.Panel1
            // 
            this.mainSplit.Panel1.BackColor = System.Drawing.SystemColors.Window;
            this.mainSplit.Panel1.Controls.Add(this.upperSplitter);
            // 
            // mainSplit.Panel2
            // 
            this.mainSplit.Panel2.Controls.Add(this.m_leftButton);
            this.mainSplit.Panel2.Controls.Add(this.m_midButton);
            this.mainSplit.Panel2.Controls.Add(this.m_rightButton);
            this.mainSplit.Size = new System.Drawing.Size(438, 226);
            this.mainSplit.SplitterDistance = 183;
            this.mainSplit.TabIndex = 0;
            // 
            // upperSplitter
            // 
            this.upperSplitter.Dock = System.Windows.Forms.DockStyle.Fill;
            this.upperSplitter.IsSplitterFixed = true;
            this.upperSplitter.Location = new System.Drawing.Point(0, 0);
            this.upperSplitter.Name = "upperSplitter";
            // 
            // upperSplitter.Panel1
            // 
            this.upperSplitter.Panel1.Controls.Add(this.m_pictureBox);
            // 
            // upperSplitter.Panel2
            // 
            this.upperSplitter.Panel2.Controls.Add(this.m_textLabel);
            this.upperSplitter.Panel2.Controls.Add(this.m_footerLabel);
            this.upperSplitter.Panel2.Controls.Add(this.m_headerLabel);
            this.upperSplitter.Panel2.Padding = new System.Windows.Forms.Padding(8);
            this.upperSplitter.Size = new System.Drawing.Size(438, 183);
            this.upperSplitter.SplitterDistance = 56;
            this.upperSplitter.SplitterWidth = 1;
            this.upperSplitter.TabIndex = 0;
            // 
            // m_pictureBox
            // 
            this.m_pictureBox.Location = new System.Drawing.Point(21, 22);
            this.m_pictureBox.Name = "m_pictureBox";
            this.m_pictureBox.Size = new System.Drawing.Size(32, 32);
            this.m_pictureBox.TabIndex = 0;
            this.m_pictureBox.TabStop = false;
            // 
            // m_textLabel
            // 
            this.m_textLabel.BackColor = System.Drawing.SystemColors.Window;
            this.m_textLabel.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.m_textLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_textLabel.Location = new System.Drawing.Point(8, 39);
            this.m_textLabel.Name = "m_textLabel";
            this.m_textLabel.ReadOnly = true;
            this.m_textLabel.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.Vertical;
            this.m_textLabel.Size = new System.Drawing.Size(365, 99);
            this.m_textLabel.TabIndex = 3;
            this.m_textLabel.TabStop = false;
            this.m_textLabel.Text = "";
            // 
            // m_footerLabel
            // 
            this.m_footerLabel.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.m_footerLabel.Location = new System.Drawing.Point(8, 138);
            this.m_footerLabel.Name = "m_footerLabel";
            this.m_footerLabel.Size = new System.Drawing.Size(365, 37);
            this.m_footerLabel.TabIndex = 1;
            // 
            // m_headerLabel
            // 
            this.m_headerLabel.Dock = System.Windows.Forms.DockStyle.Top;
            this.m_headerLabel.Location = new System.Drawing.Point(8, 8);
            this.m_headerLabel.Name = "m_headerLabel";
            this.m_headerLabel.Size = new System.Drawing.Size(365, 31);
            this.m_headerLabel.TabIndex = 0;
            // 
            // m_leftButton
            // 
            this.m_leftButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.m_leftButton.Location = new System.Drawing.Point(195, 9);
            this.m_leftButton.Name = "m_leftButton";
            this.m_leftButton.Size = new System.Drawing.Size(75, 23);
            this.m_leftButton.TabIndex = 2;
            this.m_leftButton.UseVisualStyleBackColor = true;
            // 
            // m_midButton
            // 
            this.m_midButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.m_midButton.Location = new System.Drawing.Point(276, 9);
            this.m_midButton.Name = "m_midButton";
            this.m_midButton.Size = new System.Drawing.Size(75, 23);
            this.m_midButton.TabIndex = 1;
            this.m_midButton.UseVisualStyleBackColor = true;
            // 
            // m_rightButton
            // 
            this.m_rightButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.m_rightButton.Location = new System.Drawing.Point(357, 9);
            this.m_rightButton.Name = "m_rightButton";
            this.m_rightButton.Size = new System.Drawing.Size(75, 23);
            this.m_rightButton.TabIndex = 0;
            this.m_rightButton.UseVisualStyleBackColor = true;
            // 
            // MsgBox
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(438, 226);
            this.Controls.Add(this.mainSplit);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "MsgBox";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "MsgBox";
            this.mainSplit.Panel1.ResumeLayout(false);
            this.mainSplit.Panel2.ResumeLayout(false);
            this.mainSplit.ResumeLayout(false);
            this.upperSplitter.Panel1.ResumeLayout(false);
            this.upperSplitter.Panel2.ResumeLayout(false);
            this.upperSplitter.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.m_pictureBox)).EndInit();
            this.ResumeLayout(false);

		}
		#endregion
	}
}
