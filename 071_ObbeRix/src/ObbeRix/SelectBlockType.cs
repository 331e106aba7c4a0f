/*
 * Modal dialog that lets the user pick the add-in's default block type from the node types of a
 * KNAddinDocument. The caller sets AddinDocument and DefaultBlock before ShowDialog and reads
 * DefaultBlock back after OK. On load the combo box is filled and preselected, and the dialog
 * cancels itself when no types exist.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Data.OleDb;

using DranoTo;
using WelriLia;
using KNAddinShared;


namespace ObbeRix
{
	/// <summary>
	/// Summary description for SelectBlockType.
	/// </summary>
	class SelectBlockType : System.Windows.Forms.Form
	{
		private System.Windows.Forms.ComboBox comboBoxTypes;
		private System.Windows.Forms.Button buttonCancel;
		private System.Windows.Forms.Button buttonOK;
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		private string selectedBlockType;
		private KNAddinDocument addinDoc;

		/// <summary>
		/// If setup throws, the partly built form is disposed before the exception is rethrown.
		/// </summary>
		public SelectBlockType()
		{
			try
			{
				//
				// Required for Windows Form Designer support
				//
				InitializeComponent();

				DefaultBlock = null;
				AddinDocument = null;

				LocalizeControls();
			}
			catch
			{
				Dispose();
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
			this.comboBoxTypes = new System.Windows.Forms.ComboBox();
			this.buttonCancel = new System.Windows.Forms.Button();
			this.buttonOK = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// comboBoxTypes
			// 
			this.comboBoxTypes.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.comboBoxTypes.FormattingEnabled = true;
			this.comboBoxTypes.Location = new System.Drawing.Point(12, 12);
			this.comboBoxTypes.Name = "comboBoxTypes";
			this.comboBoxTypes.Size = new System.Drawing.Size(268, 21);
			this.comboBoxTypes.TabIndex = 0;
			// 
			// buttonCancel
			// 
			this.buttonCancel.Location = new System.Drawing.Point(205, 39);
			this.buttonCancel.Name = "buttonCancel";
			this.buttonCancel.Size = new System.Drawing.Size(75, 23);
			this.buttonCancel.TabIndex = 2;
			this.buttonCancel.Text = "&Cancel";
			this.buttonCancel.UseVisualStyleBackColor = true;
			this.buttonCancel.Click += new System.EventHandler(this.buttonCancel_Click);
			// 
			// buttonOK
			// 
			this.buttonOK.Location = new System.Drawing.Point(124, 39);
			this.buttonOK.Name = "buttonOK";
			this.buttonOK.Size = new System.Drawing.Size(75, 23);
			this.buttonOK.TabIndex = 1;
			this.buttonOK.Text = "&OK";
			this.buttonOK.UseVisualStyleBackColor = true;
			this.buttonOK.Click += new System.EventHandler(this.buttonOK_Click);
			// 
			// SelectBlockType
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(292, 69);
			this.Controls.Add(this.buttonOK);
			this.Controls.Add(this.buttonCancel);
			this.Controls.Add(this.comboBoxTypes);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow;
			this.Name = "SelectBlockType";
			this.Text = "Select Block Type";
			this.Load += new System.EventHandler(this.SelectBlockType_Load);
			this.ResumeLayout(false);

		}
		#endregion

		#region Public Properties

		public string DefaultBlock
		{
			get { return selectedBlockType; }
			set { selectedBlockType = value; }
		}

		public KNAddinDocument AddinDocument
		{
			get { return addinDoc; }
			set { addinDoc = value; }
		}

		#endregion

		#region Event Handlers

		/// <summary>
		/// AddinDocument must be set before the form loads, because it is used here without a null
		/// check.
		/// </summary>
		private void SelectBlockType_Load(object sender, System.EventArgs e)
		{
			string[] types = AddinDocument.GetNodeTypes();

			if (types != null)
			{
				int numTypes = types.Length;

				if (numTypes != 0)
				{
					for (int i = 0; i < types.Length; i++)
					{
						string type = types[i];		
						// Null and empty type names are left out of the list.
						if (type != null && type != "")
							comboBoxTypes.Items.Add(type);
					}

					// The caller's default is preselected; without one, the first reported type is
					// preselected.
					if (DefaultBlock != null)
						comboBoxTypes.SelectedItem = DefaultBlock;
					else
						comboBoxTypes.SelectedItem = types[0];

					return;
				}
			}

			// With no types the dialog closes as Cancel, so the caller keeps its previous default.
			DialogResult = System.Windows.Forms.DialogResult.Cancel;
			Close();
			return;
		}

		private void buttonOK_Click(object sender, System.EventArgs e)
		{
			// With nothing selected this stores null, and OnCreateBlockCmd then falls back to the
			// first node type.
			DefaultBlock = (string)comboBoxTypes.SelectedItem;
			DialogResult = System.Windows.Forms.DialogResult.OK;
			Close();
		}

		private void buttonCancel_Click(object sender, System.EventArgs e)
		{
			DialogResult = System.Windows.Forms.DialogResult.Cancel;
			Close();
		}
		#endregion
		
		#region Localization

		private void LocalizeControls()
		{
			VTolerantResourceManager resMgr = DMAddin4Ustn.LocalizedResourceManager();
			// These localized strings replace the English texts set in InitializeComponent.
			Text = resMgr.GetLocalizedString("SelectBlockTypeDlgTitle");
			buttonOK.Text = resMgr.GetLocalizedString("SelectBlockTypeDlgBtnOK");
			buttonCancel.Text = resMgr.GetLocalizedString("SelectBlockTypeDlgBtnCancel");
			return;
		}
		#endregion
	}
}
