/*
 * Collects one line of validated text from the user in a modal dialog and defines small holder
 * types used around it. FrmInputText fills its caption, group label, initial text and length limit
 * on Load, re-validates on every text change, and stores the trimmed text only when OK is pressed.
 * DocListState, TabStripActionEventArgsExt and WindowWrapper only carry values: list state,
 * check-in options, and a native window handle exposed as an IWin32Window.
 */
using System;
using System.Runtime.InteropServices;
using System.ComponentModel;

namespace ObbeRix
{
	public class FrmInputText: System.Windows.Forms.Form
	{
		private string				m_dlgText;
		private string				m_lblText;
		private string				m_editText;
		private int					m_editLen;
		private string				m_outText;

		private string				m_invalidChars;
		private string				m_toolTipText;
		private System.Windows.Forms.ToolTip	m_tooltip;

		public FrmInputText(string dlgText, string labelText, string editText, int editLen)
		{
			// bThrow becomes true only after every setup step succeeds, so if anything throws, the
			// finally block disposes the half-built form before the exception propagates.
			bool bThrow = false;
			try
			{
				//
				// Required for Windows Form Designer support
				//
				InitializeComponent();
		
				m_dlgText = dlgText;
				m_editText = editText;
				m_editLen = editLen;
				m_lblText = labelText;
				m_outText = null;

				// The doubled quote in the verbatim string is one double-quote character; the same
				// set is formatted into the tooltip text.
				m_invalidChars = @"\/,:;<>!?%*&^$#'""|";
				string strTip = DMPWClient.LocalizedResourceManager().GetLocalizedString("MsgFormatInvalidChars");
				m_toolTipText = string.Format(strTip, m_invalidChars);
                m_tooltip = new System.Windows.Forms.ToolTip();

				bThrow = true;
			}
			finally
			{
				if (!bThrow)
				{
					Dispose(true);
				}
			}
		}


		[System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
        protected override void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
		{
			// base.Dispose sits in finally so the form is still disposed even if disposing
			// components throws.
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
			this.m_btnOK = new System.Windows.Forms.Button();
			this.m_btnCancel = new System.Windows.Forms.Button();
			this.m_groupBox = new System.Windows.Forms.GroupBox();
			this.m_textBox = new System.Windows.Forms.TextBox();
			this.m_groupBox.SuspendLayout();
			this.SuspendLayout();
			// 
			// m_btnOK
			// 
			this.m_btnOK.Enabled = false;
			this.m_btnOK.Location = new System.Drawing.Point(242, 79);
			this.m_btnOK.Name = "m_btnOK";
			this.m_btnOK.Size = new System.Drawing.Size(75, 23);
			this.m_btnOK.TabIndex = 0;
			this.m_btnOK.Text = "&OK";
			this.m_btnOK.UseVisualStyleBackColor = true;
			this.m_btnOK.Click += new System.EventHandler(this.OnOK);
			// 
			// m_btnCancel
			// 
			this.m_btnCancel.Location = new System.Drawing.Point(323, 79);
			this.m_btnCancel.Name = "m_btnCancel";
			this.m_btnCancel.Size = new System.Drawing.Size(75, 23);
			this.m_btnCancel.TabIndex = 1;
			this.m_btnCancel.Text = "&Cancel";
			this.m_btnCancel.UseVisualStyleBackColor = true;
			this.m_btnCancel.Click += new System.EventHandler(this.OnCancel);
			// 
			// m_groupBox
			// 
			this.m_groupBox.Controls.Add(this.m_textBox);
			this.m_groupBox.Location = new System.Drawing.Point(3, 13);
			this.m_groupBox.Name = "m_groupBox";
			this.m_groupBox.Size = new System.Drawing.Size(397, 56);
			this.m_groupBox.TabIndex = 2;
			this.m_groupBox.TabStop = false;
			this.m_groupBox.Text = "groupBox1";
			// 
			// m_textBox
			// 
			this.m_textBox.Location = new System.Drawing.Point(7, 30);
			this.m_textBox.Name = "m_textBox";
			this.m_textBox.Size = new System.Drawing.Size(382, 20);
			this.m_textBox.TabIndex = 0;
			this.m_textBox.TextChanged += new System.EventHandler(this.OnTextChanged);
			this.m_textBox.KeyDown += new System.Windows.Forms.KeyEventHandler(this.OnTextBoxKeyDown);
			// 
			// FrmInputText
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(404, 114);
			this.Controls.Add(this.m_groupBox);
			this.Controls.Add(this.m_btnCancel);
			this.Controls.Add(this.m_btnOK);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "FrmInputText";
			this.ShowIcon = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "FrmInputText";
			this.Load += new System.EventHandler(this.OnFormLoad);
			this.Shown += new System.EventHandler(this.OnShown);
			this.m_groupBox.ResumeLayout(false);
			this.m_groupBox.PerformLayout();
			this.ResumeLayout(false);

		}
		#endregion


		private System.Windows.Forms.Button m_btnOK;
		private System.Windows.Forms.Button m_btnCancel;
		private System.Windows.Forms.GroupBox m_groupBox;
		private System.Windows.Forms.TextBox m_textBox;

		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components;

		public string GetInputText()
		{
            // Stays null unless OK was pressed, so a null result means the dialog was cancelled or
            // closed.
            return m_outText;
		}

		protected void OnTextBoxKeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
		{
			// Enter submits only while OK is enabled, so invalid text can never be accepted from
			// the keyboard.
			if (System.Windows.Forms.Keys.Return == e.KeyCode && m_btnOK.Enabled)
			{
				OnOK(null, null);
			}
			else if (System.Windows.Forms.Keys.Escape == e.KeyCode)
			{
				OnCancel(null, null);
			}
		}

		protected void OnFormLoad(object sender, System.EventArgs e)
		{
			Text = m_dlgText;
			m_groupBox.Text = m_lblText;
			// Setting Text raises TextChanged, so the initial text is validated at once and OK,
			// disabled by the designer, is enabled if that text is valid.
			m_textBox.Text = m_editText;

			m_textBox.MaxLength = m_editLen;
		}

		protected void OnOK(object sender, System.EventArgs e)
		{
			m_outText = m_textBox.Text.Trim();
			Close();
		}


		protected void OnCancel(object sender, System.EventArgs e)
		{
            Close();
		}

		[return: MarshalAs(UnmanagedType.U1)]
        protected bool ValidateInput()
		{
			bool bValid = false;

			string strText = m_textBox.Text.Trim();
			// Valid only when the trimmed text is non-empty and IndexOfAny returns -1; e.g. " a/b
			// " trims to "a/b", where '/' is found at index 1, so it is rejected, and "   " is
			// rejected for being empty.
			if (0 != strText.Length && 0 >  strText.IndexOfAny(m_invalidChars.ToCharArray()))
			{
				return true;
			}

			return bValid;
		}

		protected void OnTextChanged(object sender, System.EventArgs e)
		{
            m_btnOK.Enabled = ValidateInput();
			if (!m_btnOK.Enabled)
			{
				// display tooltip
				m_tooltip.IsBalloon = true;
				m_tooltip.ShowAlways = true;
				// The balloon appears above the middle of the text box and is shown again, for
				// 10000 ms, on every change that leaves the text invalid.
				m_tooltip.Show(m_toolTipText, m_textBox, m_textBox.Width / 2, m_textBox.Height * -2, 10000);
			}
			else
			{
				// remove tooltip
				m_tooltip.Hide(m_textBox);
			}
		}

		protected void OnShown(object sender, System.EventArgs e)
		{
			// Selecting everything once the form is visible lets typing replace the default text.
			m_textBox.Focus();
			m_textBox.SelectAll();
		}
	}
}

/// <summary>
/// Holds a document list window handle together with a check state and project, document and
/// attribute IDs, all starting at null, false or zero.
/// </summary>
internal class DocListState
{
	public unsafe HWND__* m_hDocListWnd;
	public bool m_checkState;
	public int m_projectID;
	public int m_documentID;
	public int m_attrID;

	public unsafe DocListState()
	{
		m_hDocListWnd = null;
		m_checkState = false;
		m_projectID = 0;
		m_documentID = 0;
		m_attrID = 0;
	}
}


/// <summary>
/// Adds apply-to-all, commit, check-in type and comment options to cancellable event arguments.
/// </summary>
class TabStripActionEventArgsExt : ObbeRix.CancellableEventArgs
{
	bool m_applyToAll;
	bool m_doCommit;
    ObbeRix.CheckInType m_type;
    string m_comment;

	public bool ApplyToAll
	{
        [return : MarshalAs(UnmanagedType.U1)]
                get {
				return m_applyToAll;
				}
        [param : MarshalAs(UnmanagedType.U1)]
                set {
            m_applyToAll = value;
        }
	}

	public bool DoCommit
	{
        [return : MarshalAs(UnmanagedType.U1)]
                get {
				return m_doCommit;
				}
        [param : MarshalAs(UnmanagedType.U1)]
                set {
            m_doCommit = value;
        }
	}
	
	public ObbeRix.CheckInType Type
	{
		get
		{
			return m_type;
		}
		set
		{
			m_type = value;
		}
	}

	public string Comment
	{
		get
		{
			return m_comment;
		}
		set
		{
			m_comment = value;
		}
	}
    
	//default constructor
	public TabStripActionEventArgsExt()
	{
	}
}

/// <summary>
/// Wraps a raw window handle so it can be passed where an IWin32Window owner is expected.
/// </summary>
internal class WindowWrapper : System.Windows.Forms.IWin32Window
{
	public IntPtr _hwnd;

	public WindowWrapper(IntPtr handle)
	{
		_hwnd = handle;
	}

	public virtual IntPtr Handle
	{
		get
		{
			return _hwnd;
		}
	}
}
