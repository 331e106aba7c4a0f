/*
 * A fixed-size modal dialog asks the user to confirm stopping a named rendition job and takes an
 * optional comment. OK and Cancel set the form's DialogResult, and Enter and Escape are mapped to
 * them. After the dialog closes, the caller reads Comment to get the trimmed text.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace rendsvcmon
{
/// <summary>
/// Asks to confirm stopping a rendition job, with an optional comment for the service.
/// </summary>
public class RendsvcConfirmStopJobForm : Form
{
    private Label MessageLabel;
    private Label CommentLabel;
    private TextBox CommentTextBox;
    private Button OKButton;
    private Button CancelStopButton;

    public RendsvcConfirmStopJobForm(string jobname)
    {
        // The job name is shown inside quotes; a null name appears as empty quotes, because
        // string.Format treats null as empty.
        this.MessageLabel = new Label { Text = string.Format("Stop the rendition job \"{0}\"?", jobname), Location = new Point(12, 12), AutoSize = true };
        this.CommentLabel = new Label { Text = "Comment:", Location = new Point(12, 40), AutoSize = true };
        this.CommentTextBox = new TextBox { Location = new Point(12, 58), Size = new Size(356, 20), Name = "CommentTextBox" };
        // A button with a DialogResult closes a modal form with that result when clicked, so no
        // click handlers are needed.
        this.OKButton = new Button { Text = "OK", DialogResult = DialogResult.OK, Location = new Point(212, 90), Name = "OKButton" };
        this.CancelStopButton = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Location = new Point(293, 90), Name = "CancelStopButton" };

        this.Text = "Stop Job";
        this.ClientSize = new Size(380, 125);
        this.FormBorderStyle = FormBorderStyle.FixedDialog;
        this.MaximizeBox = false;
        this.MinimizeBox = false;
        this.ShowInTaskbar = false;
        this.StartPosition = FormStartPosition.CenterParent;
        this.AcceptButton = this.OKButton;
        this.CancelButton = this.CancelStopButton;
        // Controls are laid out by hand at fixed positions inside the 380 by 125 client area and
        // added in this order.
        this.Controls.AddRange(new Control[] { this.MessageLabel, this.CommentLabel, this.CommentTextBox, this.OKButton, this.CancelStopButton });
    }

    /// <summary>The comment entered for the stop, trimmed; empty when none.</summary>
    public string Comment
    {
        // Whitespace-only input gives an empty string. The text box stays readable after the
        // dialog closes, until the form is disposed.
        get { return this.CommentTextBox.Text.Trim(); }
    }
}
}
