/*
 * Waits for a dialog that contains all four probe control ids. When one is found, it removes the
 * WinHooks hook, subclasses the dialog and starts a 100-interval timer on it. The first message
 * that reaches the replacement window procedure is passed on, after which the timer is killed and
 * the subclass removed.
 */
using System;
using System.Collections.Generic;
using ProjectWise.Integrations.Common.Utils;
using System.Linq;
using ProjectPlugin.Utils;

namespace ProjectPlugin.IntegratedCmdHandlers
{
  class PrintPropertiesHook : WndProcHook, IHook
  {
    private const int ApplyBtn = 0x3021;
    private const int OKBtn = 1;
    private const int CancelBtn = 2;
    private const int TabCtrl = 0x3020;
    List<int> _probeIds = new List<int> { ApplyBtn, OKBtn, CancelBtn, TabCtrl };

    public WinHooks WinHook { get; set; }

    public override IntPtr NewWndProc(IntPtr hWnd, uint msg, IntPtr wParam, IntPtr lParam)
    {
      var res = base.NewWndProc(hWnd, msg, wParam, lParam);
      Win32.KillTimer(hWnd, TimerId);
      Detach(hWnd);
      return res;
    }
    protected IntPtr OrigWndProc(IntPtr hWnd, uint msg, IntPtr wParam, IntPtr lParam)
    {
      return base.NewWndProc(hWnd, msg, wParam, lParam);
    }

    public void ProcessWindow(IntPtr hWnd)
    {
      if (!Win32.IsDialog(hWnd)) return;
      // All four controls must be present; a dialog missing any one of them is ignored and the
      // hook stays installed.
      if (_probeIds.All(itm => Win32.GetDlgItem(hWnd, itm) != IntPtr.Zero))
      {
        WinHook.UnHook();
        Attach(hWnd);
        Win32.SetTimer(hWnd, TimerId, 100);
      }
    }
  }
}
