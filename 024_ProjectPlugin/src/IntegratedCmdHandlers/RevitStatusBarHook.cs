/*
 * Subclasses Revit's main-window status bar while a ProgressDialog runs, and re-enables cancelling
 * on that dialog once the status bar's cancel button appears. Hooking happens only in the
 * constructor; if the status bar or either of its combo and options children cannot be found,
 * nothing is attached and the progress dialog is never changed.
 */
using ProjectPlugin.Utils;
using PwdiProjectPresentation.Messages;
using ProjectWise.Integrations.Common.Utils;
using System;

namespace ProjectPlugin.IntegratedCmdHandlers
{
  class RevitStatusBarHook : WndProcHook
  {
    private const int cancelBtnID = 0x8361;
    private const int statusBarID = 0xE801;
    private const int statusBarComboID = 1746;
    private const int statusBarOptionsID = 0x8473;
    private ProgressDialog _progressDlg;

    public RevitStatusBarHook(ProgressDialog progressDlg)
    {
      _progressDlg = progressDlg;
      SetHook();
    }

    public override IntPtr NewWndProc(IntPtr hWnd, uint msg, IntPtr wParam, IntPtr lParam)
    {

      // 0x210 is WM_PARENTNOTIFY, and low word 1 is WM_CREATE, so this matches creation of the
      // child whose id is cancelBtnID. The message is forwarded before the subclass is removed.
      if (0x210 == msg && 1 == wParam.ToInt32().LOWORD() && cancelBtnID == wParam.ToInt32().HIWORD())
      {
        var val = base.NewWndProc(hWnd, msg, wParam, lParam);
        Detach(hWnd);
        _progressDlg.EnableCancelling = true;
        return val;
      }
      return base.NewWndProc(hWnd, msg, wParam, lParam);
    }

    private void SetHook()
    {
      // Attaching is skipped when already attached or when there is no main window handle.
      if (!IsAttached && IntPtr.Zero != Application.MainWindow)
      {
        var status = Win32.GetDlgItem(Application.MainWindow, statusBarID);
        if (IntPtr.Zero != status)
        {
          var combo = Win32.GetDlgItem(status, statusBarComboID);
          var opts = Win32.GetDlgItem(status, statusBarOptionsID);
          if (IntPtr.Zero != combo && IntPtr.Zero != opts)
            Attach(status);
        }
      }
    }
  }
}
