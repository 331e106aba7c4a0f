/*
 * Makes a window transparent on construction and visible again on Dispose, so a using block hides
 * the window only for its scope.
 */
using System;

namespace ODMAManagedArx.MgdUtils
{
    public class WindowHider : IDisposable
    {
        private IntPtr _hWnd = IntPtr.Zero;

        public WindowHider(IntPtr hWnd)
        {
            _hWnd = hWnd; //save hWnd
            Win32.MakeTransparent(_hWnd); //make transparent
        }

        public void Dispose()
        {
            Win32.MakeVisible(_hWnd); //make visible
        }
    }
}
