using System;
using System.Runtime.InteropServices;
using System.Text;

namespace PwdiProjectPresentation
{
    //https://pinvoke.net/default.aspx/user32.sendmessage

    internal static class NativeMethods
    {
        [DllImport("mpr.dll", CharSet = CharSet.Unicode, SetLastError = true, BestFitMapping = false, ThrowOnUnmappableChar = true)]
        public static extern int WNetGetConnection([MarshalAs(UnmanagedType.LPTStr)] string localName,
            [MarshalAs(UnmanagedType.LPTStr)] StringBuilder remoteName, ref int length);

        //Methods to change Windows styles.
        [DllImport("user32.dll")]
        public static extern int GetWindowLong(IntPtr hwnd, int index);

        [DllImport("user32.dll")]
        public static extern int SetWindowLong(IntPtr hwnd, int index, int value);

        //Method to redraw windows.  The window will be redrawn when next repainted by Windows.
        [DllImport("user32.dll")]
        public static extern bool SetWindowPos(
            IntPtr hwnd, // window handle
            IntPtr hwndInsertAfter, // placement-order handle
            int x, // horizontal position
            int y, // vertical position
            int width, // width
            int height, // height
            uint flags); // window positioning flags

        [DllImport("user32.dll", SetLastError = true)]
        public static extern IntPtr SendMessage(
            IntPtr hWnd,     // handle to destination window  
            uint Msg,        // message  
            IntPtr wParam,   // first message parameter  
            IntPtr lParam    // second message parameter  
        );
    }
}
