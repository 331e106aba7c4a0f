using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace SessionFileMgr
{
    /// <summary>
    /// The window that shows the session file manager when the host has no palette for it.
    /// </summary>
    [ComVisible(false)]
    public class SFMForm : Form
    {
        public SFMForm(SFMFormMain sfm)
        {
            Text = sfm.GetName();
            ClientSize = new System.Drawing.Size(400, 500);
            sfm.Dock = DockStyle.Fill;
            Controls.Add(sfm);
        }
    }
}
