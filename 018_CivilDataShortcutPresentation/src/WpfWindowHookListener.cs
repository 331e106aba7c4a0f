/*
 * Passes the WPF window behind a native handle to every registered hook, in list order. Handles
 * with no HwndSource, or whose root visual is not a Window, are ignored. ExportHook adds its
 * settings hook to the shared static Hooks list.
 */
using System;
using System.Windows;
using System.Windows.Interop;
using System.Collections.Generic;

namespace CivilDataShortcut.Presentation
{
  public static class WpfWindowHookListener
  {
    public static List<IWindowHook> Hooks = new List<IWindowHook>();

    public static void ProcessWindow(IntPtr hWnd)
    {
       HwndSource source = HwndSource.FromHwnd(hWnd);

      if(source == null)
      {
        return;
      }

      System.Windows.Window wpfWindow = source.RootVisual as System.Windows.Window;

      if (wpfWindow != null)
      {
        foreach (IWindowHook handler in Hooks)
          {
            handler.ProcessWindow(wpfWindow);
          }
      }

    }
  }
}
