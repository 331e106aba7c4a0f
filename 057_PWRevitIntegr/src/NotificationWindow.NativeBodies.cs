// More of NotificationWindow: the members whose bodies were native (the DS notification interface, placement) and
// the Win32 helpers it calls as Stubs.
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using DS;

namespace PWRevitIntegr
{
  public partial class NotificationWindow
  {
    /// <summary>Shows a notification; called from any thread, it runs on the window's thread.</summary>
    public void WriteNotification(string str, string caption, NotificationPriority priority)
    {
      if (IsHandleCreated && InvokeRequired)
        m_previousInvokeResult = BeginInvoke(new WriteNotificationDelegate(WriteNotificationInternal), str, caption, priority);
      else
        WriteNotificationInternal(str, caption, priority);
    }

    public void HideNotification()
    {
      if (IsHandleCreated && InvokeRequired)
        m_previousInvokeResult = BeginInvoke(new HideNotificationDelegate(HideNotificationInternal));
      else
        HideNotificationInternal();
    }

    /// <summary>Places the window at the bottom right of the working area, shown or not.</summary>
    private void SetupPlacementAndStyles(bool bShow)
    {
      System.Drawing.Rectangle area = Screen.PrimaryScreen.WorkingArea;
      Location = new System.Drawing.Point(area.Right - Width, area.Bottom - Height);
      TopMost = bShow;
      if (bShow)
      {
        Opacity = shownOpacity;
        Visible = true;
      }
    }
  }

  /// <summary>The Win32 helpers the notification window calls.</summary>
  internal static unsafe class Stubs
  {
    /// <summary>Set once the window is destroyed: its caret is no longer hidden.</summary>
    internal static bool windowDestroyed;

    [DllImport("user32.dll", EntryPoint = "HideCaret")]
    private static extern int NativeHideCaret(void* hWnd);

    internal static int HideCaret(void* hWnd)
    {
      try { return NativeHideCaret(hWnd); }
      catch (Exception ex) when (ex is DllNotFoundException || ex is EntryPointNotFoundException) { return 0; } // no user32 (Mono on Linux): the caret is the toolkit's
    }

    internal static uint GetTickCount()
    {
      return (uint)Environment.TickCount;
    }
  }
}
