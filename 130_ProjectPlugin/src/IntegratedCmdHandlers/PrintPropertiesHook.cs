/*
 * Subclasses a dialog once ProcessWindow finds Apply, OK, Cancel and tab controls in it, and lets
 * go after one message. WinHook must be set before ProcessWindow is called, because the window
 * hook is removed before Attach and before a 100 ms timer starts on the dialog.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using ProjectPlugin.Utils;

namespace ProjectPlugin.IntegratedCmdHandlers
{
  public class PrintPropertiesHook : WndProcHook, IHook
  {
    private const int ApplyBtn = 12321;
    private const int OKBtn = 1;
    private const int CancelBtn = 2;
    private const int TabCtrl = 12320;

    private readonly List<int> _probeIds = new List<int>
    {
      ApplyBtn,
      OKBtn,
      CancelBtn,
      TabCtrl
    };

    /// <summary>
    /// Forwards the message to the base procedure, then kills the timer and detaches, so the
    /// subclass handles at most one message after Attach.
    /// </summary>
    public override nint NewWndProc(nint hWnd, uint msg, nint wParam, nint lParam)
    {
      var res = base.NewWndProc(hWnd, msg, wParam, lParam);

      //Reset Timer
      Win32.KillTimer(hWnd, TimerId);
      Detach(hWnd);
      return res;
    }

    protected nint OrigWndProc(nint hWnd, uint msg, nint wParam, nint lParam)
    {
      return base.NewWndProc(hWnd, msg, wParam, lParam);
    }

    public void ProcessWindow(nint hWnd)
    {
      if (!Win32.IsDialog(hWnd)) return;
      if (_probeIds.All(itm => Win32.GetDlgItem(hWnd, itm) != IntPtr.Zero))
      {
        WinHook.UnHook();
        Attach(hWnd);
        Win32.SetTimer(hWnd, TimerId, 100, null);
      }
    }

    public WinHooks WinHook { get; set; }
  }
}
