/*
 * Exposes the current process's main window handle as a Windows Forms IWin32Window, such as for
 * dialog owners. The constructor reads the handle once; the Handle getter reads it again whenever
 * the cached value is zero, and otherwise asks user32 IsWindow whether the cached window still
 * exists, clearing the cache if it does not.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace PWRevitIntegr
{
    public class AppWindow : IWin32Window
    {
        [DllImport("user32.dll")]
        private static extern int IsWindow(IntPtr hWnd);

        private IntPtr m_Handle;
        public virtual unsafe IntPtr Handle
        {
            get 
            {
                if (m_Handle == IntPtr.Zero)
                {
                    try
                    {
                        // Get the handle from the main window of
                        // the current process.
                        IntPtr h = System.Diagnostics.Process.GetCurrentProcess().MainWindowHandle;
                        m_Handle = h;
                    }
                    catch (Exception)
                    {
                        m_Handle = IntPtr.Zero;
                    }
                }
                else
                {
                    // Check if window still exists
                    if (IsWindow(m_Handle) == 0)
                    {
                        // A destroyed window makes this read return zero; the handle is only
                        // fetched again on the next read, because the zero check runs before the
                        // existence check.
                        m_Handle = IntPtr.Zero;
                    }
                }

                return m_Handle;
            }
        }

        public AppWindow()
        {
            try
            {
                // Get the handle from the main window of
                // the current process.
                IntPtr h = System.Diagnostics.Process.GetCurrentProcess().MainWindowHandle;
                m_Handle = h;
            }
            catch (Exception)
            {
                m_Handle = IntPtr.Zero;
            }
        }
    }
}
