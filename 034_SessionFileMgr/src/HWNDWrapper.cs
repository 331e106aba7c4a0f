using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace SessionFileMgr
{
    /// <summary>
    /// A window handle of the host as an owner window.
    /// </summary>
    [ComVisible(false)]
    public class HWNDWrapper : IWin32Window
    {
        private IntPtr m_hWnd;

        public HWNDWrapper(IntPtr hWnd)
        {
            m_hWnd = hWnd;
        }

        public IntPtr Handle
        {
            get { return m_hWnd; }
        }
    }
}
