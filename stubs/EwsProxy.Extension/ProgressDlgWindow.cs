// Stand-in for the DMS client's EwsProxy.Extension progress window: a plain form with a status line, a progress bar
// and a Cancel button (the controls its callers set).
using System.Windows.Forms;

namespace EwsProxy.Extension
{
    public class ProgressDlgWindow : Form
    {
        public readonly Label tbStatus = new Label { Dock = DockStyle.Top, Height = 24 };
        public readonly ProgressBar progressBar = new ProgressBar { Dock = DockStyle.Top, Height = 20 };
        public readonly Button btnCancel = new Button { Dock = DockStyle.Bottom, Text = "Cancel" };

        public ProgressDlgWindow()
        {
            Width = 400;
            Height = 120;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterParent;
            Controls.Add(btnCancel);
            Controls.Add(progressBar);
            Controls.Add(tbStatus);
        }
    }
}
