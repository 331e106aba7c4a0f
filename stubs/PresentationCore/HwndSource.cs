// Stand-in for WPF's PresentationCore (added for the CAD plug-in's dialog hooks, 111): a WPF window's native window,
// made in the user32 stand-in's window table (stubs/native/user32), and HwndSource.FromHwnd, with which the hooks find
// the WPF window behind a handle that the host activates.
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace System.Windows
{
    public abstract class PresentationSource
    {
        public abstract Media.Visual RootVisual { get; set; }
    }
}

namespace System.Windows.Interop
{
    public class HwndSource : PresentationSource, IDisposable
    {
        private static readonly Dictionary<IntPtr, HwndSource> s_sources = new Dictionary<IntPtr, HwndSource>();

        [DllImport("user32.dll", CharSet = CharSet.Unicode)]
        private static extern IntPtr CreateWindowExW(int exStyle, string className, string windowName, int style, int x, int y,
            int width, int height, IntPtr parent, IntPtr menu, IntPtr instance, IntPtr param);

        [DllImport("user32.dll")]
        private static extern bool DestroyWindow(IntPtr hWnd);

        public HwndSource(int classStyle, int style, int exStyle, int x, int y, string name, IntPtr parent)
        {
            Handle = CreateWindowExW(exStyle, "HwndWrapper", name, style, x, y, 0, 0, parent, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero);
            s_sources[Handle] = this;
        }

        public IntPtr Handle { get; private set; }

        public override Media.Visual RootVisual { get; set; }

        public static HwndSource FromHwnd(IntPtr hwnd)
        {
            HwndSource source;
            return s_sources.TryGetValue(hwnd, out source) ? source : null;
        }

        public void Dispose()
        {
            s_sources.Remove(Handle);
            DestroyWindow(Handle);
            Handle = IntPtr.Zero;
        }
    }
}
