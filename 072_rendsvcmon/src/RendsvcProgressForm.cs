using System;
using System.Drawing;
using System.Windows.Forms;

namespace rendsvcmon
{
/// <summary>
/// Modeless feedback shown, centred on the monitor, while a job action runs on another thread; that thread closes it.
/// </summary>
public class RendsvcProgressForm : Form
{
    private bool m_closeRequested;

    public RendsvcProgressForm(string caption, Point parentCenter)
    {
        Label captionLabel = new Label { Text = caption, Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleCenter };
        ProgressBar progressBar = new ProgressBar { Style = ProgressBarStyle.Marquee, Dock = DockStyle.Bottom, Height = 16 };

        this.Text = caption;
        this.ClientSize = new Size(320, 70);
        this.FormBorderStyle = FormBorderStyle.FixedDialog;
        this.ControlBox = false;
        this.ShowInTaskbar = false;
        this.TopMost = true;
        this.StartPosition = FormStartPosition.Manual;
        this.Location = new Point(parentCenter.X - this.Width / 2, parentCenter.Y - this.Height / 2);
        this.Controls.Add(captionLabel);
        this.Controls.Add(progressBar);
    }

    /// <summary>Closes the form from any thread, also before it has been shown.</summary>
    public void CloseFormAsync()
    {
        lock (this)
        {
            this.m_closeRequested = true;
            if (!this.IsHandleCreated)
            {
                return;
            }
        }
        this.BeginInvoke((MethodInvoker) this.Close);
    }

    protected override void OnHandleCreated(EventArgs e)
    {
        base.OnHandleCreated(e);
        lock (this)
        {
            if (this.m_closeRequested)
            {
                this.BeginInvoke((MethodInvoker) this.Close);
            }
        }
    }
}
}
