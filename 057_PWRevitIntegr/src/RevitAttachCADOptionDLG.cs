/*
 * A modal options dialog for attaching a CAD link. Callers fill each combo box and checkbox
 * through SetComboBoxState and SetCheckBoxState, show the form, and then read the public controls
 * directly. Two handlers link the controls: checking "Current view only" disables placement and
 * orientation, and choosing the last import unit enables the custom factor box. Open returns OK
 * only after the factor text parses as a number, and Cancel returns Cancel.
 */
namespace PWRevitIntegr
{
	using DS;
	using System;
	using System.ComponentModel;
	using System.Drawing;
	using System.Globalization;
	using System.Runtime.CompilerServices;
	using System.Runtime.ExceptionServices;
	using System.Threading;
	using System.Windows.Forms;

	public class RevitAttachCADOptionDLG : Form
	{
		private TableLayoutPanel layoutPanel;

		private TableLayoutPanel pnCombos;

		private TableLayoutPanel pnCheckboxes;

		private TableLayoutPanel pnButtons;

		public Label lblCategory;

		public Label lblPositioning;

		public Label lblColors;

		public Label lblLayers;

		public Label lblPlaceAt;

		public Label lblImportUnits;

		public Button btnCancel;

		public Button btnOpen;

		public ComboBox cmbCategory;

		public ComboBox cmbPositioning;

		public ComboBox cmbColors;

		public ComboBox cmbLayers;

		public ComboBox cmbImportUnits;

		public ComboBox cmbPlaceAt;

		public CheckBox chbCurrentViewOnly;

		public CheckBox chbOrientToView;

		public CheckBox chbCorrectLines;

		public Label lblFileName;

		public TextBox txtCustomFactor;

		private Container components;

		public RevitAttachCADOptionDLG()
		{
			// Stays false if InitializeComponent throws, so the finally block disposes the partly
			// built form.
			bool bSucceeded = false;
			try
			{
				CultureInfo currentUICulture = Thread.CurrentThread.CurrentUICulture;
				// The UI culture is switched to DocStorage's PWCulture only while the controls are
				// built, then put back.
				Thread.CurrentThread.CurrentUICulture = DS.DocStorage.Instance.PWCulture;
				this.InitializeComponent();
				Thread.CurrentThread.CurrentUICulture = currentUICulture;
				bSucceeded = true;
			}
			finally
			{
				if (!bSucceeded)
				{
					base.Dispose(true);
				}
			}
		}

		/// <summary>
		/// items is a semicolon-separated list appended to any existing entries, and empty pieces
		/// are dropped. For example, "A;;B" adds two items, so selectedIndex counts only the kept
		/// ones. Enabled and Visible are applied even when items is null or empty.
		/// </summary>
		public void SetComboBoxState(ComboBox combo, string items, int selectedIndex, bool isEnabled, bool isVisible)
		{
			if (!string.IsNullOrEmpty(items))
			{
				char[] separators = new char[] { ';' };
				string[] itemNames = items.Split(separators);
				int index = 0;
				if (0 < itemNames.Length)
				{
					do
					{
						string itemName = itemNames[index];
						if (!string.IsNullOrEmpty(itemName))
						{
							combo.Items.Add(itemName);
						}
						index++;
					}
					while (index < itemNames.Length);
				}
				// -1 leaves the current selection as it is.
				if (-1 != selectedIndex)
				{
					combo.SelectedIndex = selectedIndex;
				}
			}
			combo.Enabled = isEnabled;
			combo.Visible = isVisible;
		}

		public void SetCheckBoxState(CheckBox checkBox, bool isChecked, bool isEnabled, bool isVisible)
		{
			checkBox.Checked = isChecked;
			checkBox.Enabled = isEnabled;
			checkBox.Visible = isVisible;
		}

		private void DisposeComponents()
		{
			if (this.components != null)
			{
				this.components.Dispose();
			}
		}

		private void InitializeComponent()
		{
			this.btnCancel = new Button();
			this.btnOpen = new Button();
			this.lblFileName = new Label();
			this.cmbColors = new ComboBox();
			this.lblColors = new Label();
			this.lblLayers = new Label();
			this.cmbLayers = new ComboBox();
			this.lblImportUnits = new Label();
			this.cmbImportUnits = new ComboBox();
			this.txtCustomFactor = new TextBox();
			this.chbCurrentViewOnly = new CheckBox();
			this.lblPlaceAt = new Label();
			this.cmbPlaceAt = new ComboBox();
			this.chbOrientToView = new CheckBox();
			this.chbCorrectLines = new CheckBox();
			this.lblCategory = new Label();
			this.cmbCategory = new ComboBox();
			this.layoutPanel = new TableLayoutPanel();
			this.pnCheckboxes = new TableLayoutPanel();
			this.pnButtons = new TableLayoutPanel();
			this.pnCombos = new TableLayoutPanel();
			this.lblPositioning = new Label();
			this.cmbPositioning = new ComboBox();
			this.layoutPanel.SuspendLayout();
			this.pnCheckboxes.SuspendLayout();
			this.pnButtons.SuspendLayout();
			this.pnCombos.SuspendLayout();
			base.SuspendLayout();
			this.btnCancel.Anchor = AnchorStyles.Top | AnchorStyles.Right;
			this.btnCancel.DialogResult = DialogResult.Cancel;
			this.btnCancel.ImeMode = ImeMode.NoControl;
			this.btnCancel.Location = new Point(90, 6);
			this.btnCancel.Margin = new System.Windows.Forms.Padding(6, 6, 0, 3);
			this.btnCancel.MinimumSize = new System.Drawing.Size(75, 23);
			this.btnCancel.Name = "btnCancel";
			this.btnCancel.Size = new System.Drawing.Size(75, 23);
			this.btnCancel.TabIndex = 110;
			this.btnCancel.Text = "Cancel";
			this.btnCancel.UseVisualStyleBackColor = true;
			this.btnOpen.ImeMode = ImeMode.NoControl;
			this.btnOpen.Location = new Point(3, 6);
			this.btnOpen.Margin = new System.Windows.Forms.Padding(3, 6, 6, 3);
			this.btnOpen.MinimumSize = new System.Drawing.Size(75, 23);
			this.btnOpen.Name = "btnOpen";
			this.btnOpen.Size = new System.Drawing.Size(75, 23);
			this.btnOpen.TabIndex = 100;
			this.btnOpen.Text = "Open";
			this.btnOpen.UseVisualStyleBackColor = true;
			this.btnOpen.Click += new EventHandler(this.btnOpen_Click);
			this.lblFileName.AutoEllipsis = true;
			this.pnCombos.SetColumnSpan(this.lblFileName, 2);
			this.lblFileName.Dock = DockStyle.Fill;
			this.lblFileName.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f, FontStyle.Bold);
			this.lblFileName.Location = new Point(3, 3);
			this.lblFileName.Margin = new System.Windows.Forms.Padding(3, 3, 0, 3);
			this.lblFileName.Name = "lblFileName";
			this.lblFileName.Size = new System.Drawing.Size(348, 13);
			this.lblFileName.TabIndex = 0;
			this.lblFileName.Text = "File name";
			this.cmbColors.DisplayMember = "1";
			this.cmbColors.Dock = DockStyle.Right;
			this.cmbColors.DropDownStyle = ComboBoxStyle.DropDownList;
			this.cmbColors.FormattingEnabled = true;
			this.cmbColors.Location = new Point(67, 76);
			this.cmbColors.Margin = new System.Windows.Forms.Padding(0, 3, 0, 3);
			this.cmbColors.Name = "cmbColors";
			this.cmbColors.Size = new System.Drawing.Size(284, 21);
			this.cmbColors.TabIndex = 30;
			this.lblColors.AutoSize = true;
			this.lblColors.Dock = DockStyle.Left;
			this.lblColors.Location = new Point(3, 79);
			this.lblColors.Margin = new System.Windows.Forms.Padding(3, 6, 0, 3);
			this.lblColors.Name = "lblColors";
			this.lblColors.Size = new System.Drawing.Size(39, 18);
			this.lblColors.TabIndex = 0;
			this.lblColors.Text = "Colors:";
			this.lblLayers.AutoSize = true;
			this.lblLayers.Dock = DockStyle.Left;
			this.lblLayers.Location = new Point(3, 52);
			this.lblLayers.Margin = new System.Windows.Forms.Padding(3, 6, 0, 3);
			this.lblLayers.Name = "lblLayers";
			this.lblLayers.Size = new System.Drawing.Size(41, 18);
			this.lblLayers.TabIndex = 0;
			this.lblLayers.Text = "Layers:";
			this.cmbLayers.Dock = DockStyle.Right;
			this.cmbLayers.DropDownStyle = ComboBoxStyle.DropDownList;
			this.cmbLayers.FormattingEnabled = true;
			this.cmbLayers.Location = new Point(67, 49);
			this.cmbLayers.Margin = new System.Windows.Forms.Padding(0, 3, 0, 3);
			this.cmbLayers.Name = "cmbLayers";
			this.cmbLayers.Size = new System.Drawing.Size(284, 21);
			this.cmbLayers.TabIndex = 20;
			this.lblImportUnits.AutoSize = true;
			this.lblImportUnits.Dock = DockStyle.Left;
			this.lblImportUnits.Location = new Point(3, 106);
			this.lblImportUnits.Margin = new System.Windows.Forms.Padding(3, 6, 0, 3);
			this.lblImportUnits.Name = "lblImportUnits";
			this.lblImportUnits.Size = new System.Drawing.Size(64, 18);
			this.lblImportUnits.TabIndex = 0;
			this.lblImportUnits.Text = "Import units:";
			this.cmbImportUnits.Dock = DockStyle.Right;
			this.cmbImportUnits.DropDownStyle = ComboBoxStyle.DropDownList;
			this.cmbImportUnits.FormattingEnabled = true;
			this.cmbImportUnits.Location = new Point(67, 103);
			this.cmbImportUnits.Margin = new System.Windows.Forms.Padding(0, 3, 0, 3);
			this.cmbImportUnits.Name = "cmbImportUnits";
			this.cmbImportUnits.Size = new System.Drawing.Size(284, 21);
			this.cmbImportUnits.TabIndex = 40;
			this.cmbImportUnits.SelectedIndexChanged += new EventHandler(this.cmbImportUnits_SelectedIndexChanged);
			this.txtCustomFactor.Anchor = AnchorStyles.Top | AnchorStyles.Right;
			this.txtCustomFactor.Enabled = false;
			this.txtCustomFactor.Location = new Point(354, 103);
			this.txtCustomFactor.Margin = new System.Windows.Forms.Padding(3, 3, 0, 3);
			this.txtCustomFactor.Name = "txtCustomFactor";
			this.txtCustomFactor.Size = new System.Drawing.Size(63, 20);
			this.txtCustomFactor.TabIndex = 45;
			this.txtCustomFactor.Text = "1.000000";
			this.chbCurrentViewOnly.AutoSize = true;
			this.chbCurrentViewOnly.Dock = DockStyle.Left;
			this.chbCurrentViewOnly.Location = new Point(6, 3);
			this.chbCurrentViewOnly.Margin = new System.Windows.Forms.Padding(6, 3, 3, 3);
			this.chbCurrentViewOnly.Name = "chbCurrentViewOnly";
			this.chbCurrentViewOnly.Size = new System.Drawing.Size(107, 17);
			this.chbCurrentViewOnly.TabIndex = 70;
			this.chbCurrentViewOnly.Text = "Current view only";
			this.chbCurrentViewOnly.UseVisualStyleBackColor = true;
			this.chbCurrentViewOnly.CheckedChanged += new EventHandler(this.chbCurrentViewOnly_CheckedChanged);
			this.lblPlaceAt.AutoSize = true;
			this.lblPlaceAt.Dock = DockStyle.Left;
			this.lblPlaceAt.Location = new Point(3, 133);
			this.lblPlaceAt.Margin = new System.Windows.Forms.Padding(3, 6, 3, 3);
			this.lblPlaceAt.Name = "lblPlaceAt";
			this.lblPlaceAt.Size = new System.Drawing.Size(49, 18);
			this.lblPlaceAt.TabIndex = 0;
			this.lblPlaceAt.Text = "Place at:";
			this.cmbPlaceAt.Dock = DockStyle.Right;
			this.cmbPlaceAt.DropDownStyle = ComboBoxStyle.DropDownList;
			this.cmbPlaceAt.FormattingEnabled = true;
			this.cmbPlaceAt.Location = new Point(67, 130);
			this.cmbPlaceAt.Margin = new System.Windows.Forms.Padding(0, 3, 0, 3);
			this.cmbPlaceAt.Name = "cmbPlaceAt";
			this.cmbPlaceAt.Size = new System.Drawing.Size(284, 21);
			this.cmbPlaceAt.TabIndex = 50;
			this.chbOrientToView.Anchor = AnchorStyles.Top | AnchorStyles.Right;
			this.chbOrientToView.AutoSize = true;
			this.chbOrientToView.Checked = true;
			this.chbOrientToView.CheckState = CheckState.Checked;
			this.chbOrientToView.Location = new Point(325, 3);
			this.chbOrientToView.Margin = new System.Windows.Forms.Padding(3, 3, 0, 3);
			this.chbOrientToView.Name = "chbOrientToView";
			this.chbOrientToView.Size = new System.Drawing.Size(92, 17);
			this.chbOrientToView.TabIndex = 80;
			this.chbOrientToView.Text = "Orient to View";
			this.chbOrientToView.UseVisualStyleBackColor = true;
			this.chbCorrectLines.AutoSize = true;
			this.chbCorrectLines.Checked = true;
			this.chbCorrectLines.CheckState = CheckState.Checked;
			this.chbCorrectLines.Dock = DockStyle.Left;
			this.chbCorrectLines.ImeMode = ImeMode.NoControl;
			this.chbCorrectLines.Location = new Point(6, 26);
			this.chbCorrectLines.Margin = new System.Windows.Forms.Padding(6, 3, 3, 3);
			this.chbCorrectLines.Name = "chbCorrectLines";
			this.chbCorrectLines.Size = new System.Drawing.Size(193, 17);
			this.chbCorrectLines.TabIndex = 90;
			this.chbCorrectLines.Text = "Correct lines that are slightly off axis";
			this.chbCorrectLines.UseVisualStyleBackColor = true;
			this.lblCategory.AutoSize = true;
			this.lblCategory.Dock = DockStyle.Left;
			this.lblCategory.ImeMode = ImeMode.NoControl;
			this.lblCategory.Location = new Point(3, 160);
			this.lblCategory.Margin = new System.Windows.Forms.Padding(3, 6, 0, 3);
			this.lblCategory.Name = "lblCategory";
			this.lblCategory.Size = new System.Drawing.Size(52, 18);
			this.lblCategory.TabIndex = 0;
			this.lblCategory.Text = "Category:";
			this.lblCategory.Visible = false;
			this.cmbCategory.DisplayMember = "1";
			this.cmbCategory.Dock = DockStyle.Right;
			this.cmbCategory.DropDownStyle = ComboBoxStyle.DropDownList;
			this.cmbCategory.FormattingEnabled = true;
			this.cmbCategory.Location = new Point(67, 157);
			this.cmbCategory.Margin = new System.Windows.Forms.Padding(0, 3, 0, 3);
			this.cmbCategory.Name = "cmbCategory";
			this.cmbCategory.Size = new System.Drawing.Size(284, 21);
			this.cmbCategory.TabIndex = 60;
			this.cmbCategory.Visible = false;
			this.layoutPanel.AutoSize = true;
			this.layoutPanel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.layoutPanel.ColumnCount = 1;
			this.layoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
			this.layoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(SizeType.Absolute, 20f));
			this.layoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(SizeType.Absolute, 20f));
			this.layoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(SizeType.Absolute, 20f));
			this.layoutPanel.Controls.Add(this.pnCheckboxes, 0, 2);
			this.layoutPanel.Controls.Add(this.pnButtons, 0, 3);
			this.layoutPanel.Controls.Add(this.pnCombos, 0, 1);
			this.layoutPanel.Location = new Point(0, 0);
			this.layoutPanel.Margin = new System.Windows.Forms.Padding(0, 0, 6, 6);
			this.layoutPanel.Name = "layoutPanel";
			this.layoutPanel.RowCount = 4;
			this.layoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.layoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.layoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.layoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.layoutPanel.Size = new System.Drawing.Size(417, 259);
			this.layoutPanel.TabIndex = 0;
			this.pnCheckboxes.AutoSize = true;
			this.pnCheckboxes.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.pnCheckboxes.ColumnCount = 2;
			this.pnCheckboxes.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
			this.pnCheckboxes.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
			this.pnCheckboxes.Controls.Add(this.chbCurrentViewOnly, 0, 0);
			this.pnCheckboxes.Controls.Add(this.chbCorrectLines, 0, 1);
			this.pnCheckboxes.Controls.Add(this.chbOrientToView, 1, 0);
			this.pnCheckboxes.Dock = DockStyle.Fill;
			this.pnCheckboxes.Location = new Point(0, 181);
			this.pnCheckboxes.Margin = new System.Windows.Forms.Padding(0);
			this.pnCheckboxes.Name = "pnCheckboxes";
			this.pnCheckboxes.RowCount = 2;
			this.pnCheckboxes.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.pnCheckboxes.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.pnCheckboxes.RowStyles.Add(new System.Windows.Forms.RowStyle(SizeType.Absolute, 20f));
			this.pnCheckboxes.RowStyles.Add(new System.Windows.Forms.RowStyle(SizeType.Absolute, 20f));
			this.pnCheckboxes.RowStyles.Add(new System.Windows.Forms.RowStyle(SizeType.Absolute, 20f));
			this.pnCheckboxes.RowStyles.Add(new System.Windows.Forms.RowStyle(SizeType.Absolute, 20f));
			this.pnCheckboxes.RowStyles.Add(new System.Windows.Forms.RowStyle(SizeType.Absolute, 20f));
			this.pnCheckboxes.RowStyles.Add(new System.Windows.Forms.RowStyle(SizeType.Absolute, 20f));
			this.pnCheckboxes.Size = new System.Drawing.Size(417, 46);
			this.pnCheckboxes.TabIndex = 0;
			this.pnButtons.AutoSize = true;
			this.pnButtons.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.pnButtons.ColumnCount = 2;
			this.pnButtons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
			this.pnButtons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
			this.pnButtons.Controls.Add(this.btnCancel, 1, 0);
			this.pnButtons.Controls.Add(this.btnOpen, 0, 0);
			this.pnButtons.Dock = DockStyle.Right;
			this.pnButtons.Location = new Point(252, 227);
			this.pnButtons.Margin = new System.Windows.Forms.Padding(0);
			this.pnButtons.Name = "pnButtons";
			this.pnButtons.RowCount = 1;
			this.pnButtons.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.pnButtons.Size = new System.Drawing.Size(165, 32);
			this.pnButtons.TabIndex = 0;
			this.pnCombos.AutoSize = true;
			this.pnCombos.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.pnCombos.ColumnCount = 3;
			this.pnCombos.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
			this.pnCombos.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
			this.pnCombos.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
			this.pnCombos.Controls.Add(this.lblFileName, 0, 0);
			this.pnCombos.Controls.Add(this.lblPositioning, 0, 1);
			this.pnCombos.Controls.Add(this.txtCustomFactor, 2, 4);
			this.pnCombos.Controls.Add(this.cmbImportUnits, 1, 4);
			this.pnCombos.Controls.Add(this.cmbLayers, 1, 2);
			this.pnCombos.Controls.Add(this.cmbColors, 1, 3);
			this.pnCombos.Controls.Add(this.cmbCategory, 1, 6);
			this.pnCombos.Controls.Add(this.lblImportUnits, 0, 4);
			this.pnCombos.Controls.Add(this.cmbPlaceAt, 1, 5);
			this.pnCombos.Controls.Add(this.lblLayers, 0, 2);
			this.pnCombos.Controls.Add(this.lblPlaceAt, 0, 5);
			this.pnCombos.Controls.Add(this.lblColors, 0, 3);
			this.pnCombos.Controls.Add(this.lblCategory, 0, 6);
			this.pnCombos.Controls.Add(this.cmbPositioning, 1, 1);
			this.pnCombos.Dock = DockStyle.Fill;
			this.pnCombos.Location = new Point(0, 0);
			this.pnCombos.Margin = new System.Windows.Forms.Padding(0);
			this.pnCombos.Name = "pnCombos";
			this.pnCombos.RowCount = 7;
			this.pnCombos.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.pnCombos.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.pnCombos.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.pnCombos.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.pnCombos.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.pnCombos.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.pnCombos.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.pnCombos.Size = new System.Drawing.Size(417, 181);
			this.pnCombos.TabIndex = 0;
			this.lblPositioning.AutoSize = true;
			this.lblPositioning.Dock = DockStyle.Left;
			this.lblPositioning.ImeMode = ImeMode.NoControl;
			this.lblPositioning.Location = new Point(3, 25);
			this.lblPositioning.Margin = new System.Windows.Forms.Padding(3, 6, 0, 3);
			this.lblPositioning.Name = "lblPositioning";
			this.lblPositioning.Size = new System.Drawing.Size(61, 18);
			this.lblPositioning.TabIndex = 0;
			this.lblPositioning.Text = "Positioning:";
			this.cmbPositioning.DisplayMember = "1";
			this.cmbPositioning.Dock = DockStyle.Right;
			this.cmbPositioning.DropDownStyle = ComboBoxStyle.DropDownList;
			this.cmbPositioning.FormattingEnabled = true;
			this.cmbPositioning.Location = new Point(67, 22);
			this.cmbPositioning.Margin = new System.Windows.Forms.Padding(0, 3, 0, 3);
			this.cmbPositioning.Name = "cmbPositioning";
			this.cmbPositioning.Size = new System.Drawing.Size(284, 21);
			this.cmbPositioning.TabIndex = 10;
			SizeF sizeF = new SizeF(6f, 13f);
			base.AutoScaleDimensions = sizeF;
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.AutoSize = true;
			this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.CancelButton = this.btnCancel;
			this.ClientSize = new System.Drawing.Size(424, 265);
			this.ControlBox = false;
			base.Controls.Add(this.layoutPanel);
			this.FormBorderStyle = FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			base.Name = "RevitAttachCADOptionDLG";
			this.ShowIcon = false;
			this.ShowInTaskbar = false;
			this.StartPosition = FormStartPosition.CenterParent;
			this.Text = "Attach CAD Link Options";
			this.layoutPanel.ResumeLayout(false);
			this.layoutPanel.PerformLayout();
			this.pnCheckboxes.ResumeLayout(false);
			this.pnCheckboxes.PerformLayout();
			this.pnButtons.ResumeLayout(false);
			this.pnCombos.ResumeLayout(false);
			this.pnCombos.PerformLayout();
			base.ResumeLayout(false);
			base.PerformLayout();
		}

		private void chbCurrentViewOnly_CheckedChanged(object sender, EventArgs e)
		{
			this.cmbPlaceAt.Enabled = !this.chbCurrentViewOnly.Checked;
			this.chbOrientToView.Enabled = !this.chbCurrentViewOnly.Checked;
		}

		private void cmbImportUnits_SelectedIndexChanged(object sender, EventArgs e)
		{
			// Only the last entry enables the factor box. With no items, SelectedIndex -1 equals
			// Count-1 (-1), which also enables it.
			this.txtCustomFactor.Enabled = this.cmbImportUnits.SelectedIndex == this.cmbImportUnits.Items.Count - 1;
		}

		private void btnOpen_Click(object sender, EventArgs e)
		{
			// The parsed value is discarded, so callers read txtCustomFactor.Text themselves. A
			// hidden or disabled box skips the check.
			if (this.txtCustomFactor.Visible && this.txtCustomFactor.Enabled)
			{
				try
				{
					double.Parse(this.txtCustomFactor.Text);
				}
				catch (Exception)
				{
					System.Windows.Forms.MessageBox.Show(this, DS.LocalizedStrings.ScaleInvalidMessage, DS.LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Hand);
					return;
				}
			}
			base.DialogResult = System.Windows.Forms.DialogResult.OK;
			base.Close();
		}

		[HandleProcessCorruptedStateExceptions]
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
					// Sits in finally so the base form is still disposed if releasing components
					// throws.
					base.Dispose(true);
				}
				return;
			}
			base.Dispose(false);
		}
	}
}
