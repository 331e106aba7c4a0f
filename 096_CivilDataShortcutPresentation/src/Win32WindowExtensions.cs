using System;
using System.Windows;
using System.Windows.Interop;

namespace CivilDataShortcut.Presentation
{
  /// <summary>
  /// A WPF window as the owner of Windows Forms dialogs
  /// </summary>
  public static class Win32WindowExtensions
  {
    private class Win32Window : System.Windows.Forms.IWin32Window
    {
      public IntPtr Handle { get; set; }
    }

    public static System.Windows.Forms.IWin32Window Get32Wnd(this Window window)
    {
      return new Win32Window { Handle = window == null ? IntPtr.Zero : new WindowInteropHelper(window).Handle };
    }
  }
}
