// The options dialog that the Revit add-in's Options command shows (in no version): the user settings of
// Configuration that the add-in reads, loaded, shown and saved when the user accepts.
using System.Windows.Forms;

namespace DS
{
    public class OptionsForm : Form
    {
        private readonly CheckBox chkResolveLinksOnOpen = new CheckBox { Text = "Resolve links on open", AutoSize = true, Top = 10, Left = 10 };
        private readonly CheckBox chkNotifyLockUnlock = new CheckBox { Text = "Notify lock and unlock", AutoSize = true, Top = 35, Left = 10 };
        private readonly CheckBox chkWorksetsSafeUpdate = new CheckBox { Text = "Worksets safe update", AutoSize = true, Top = 60, Left = 10 };

        public OptionsForm()
        {
            Text = LocalizedStrings.GeneralDlgTitle;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            Width = 300;
            Height = 160;
            var ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Top = 90, Left = 100 };
            var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Top = 90, Left = 185 };
            Controls.AddRange(new Control[] { chkResolveLinksOnOpen, chkNotifyLockUnlock, chkWorksetsSafeUpdate, ok, cancel });
            AcceptButton = ok;
            CancelButton = cancel;
            chkResolveLinksOnOpen.Checked = Configuration.ResolveLinksOnOpen;
            chkNotifyLockUnlock.Checked = Configuration.NotifyLockUnlock;
            chkWorksetsSafeUpdate.Checked = Configuration.WorksetsSafeUpdate;
        }

        /// <summary>Shows the settings; accepted, they are saved and applied.</summary>
        public static DialogResult ShowOptionsDialog()
        {
            Configuration.Load();
            using (var form = new OptionsForm())
            {
                IWin32Window owner = DocStorage.Instance.AppWindow;
                DialogResult res = form.ShowDialog(null != owner && System.IntPtr.Zero != owner.Handle ? owner : null);
                if (DialogResult.OK == res)
                {
                    Configuration.ResolveLinksOnOpen = form.chkResolveLinksOnOpen.Checked;
                    Configuration.NotifyLockUnlock = form.chkNotifyLockUnlock.Checked;
                    Configuration.WorksetsSafeUpdate = form.chkWorksetsSafeUpdate.Checked;
                    Configuration.Save();
                    Configuration.Apply();
                }
                return res;
            }
        }
    }
}
