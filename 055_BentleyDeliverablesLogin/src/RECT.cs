using System.Runtime.InteropServices;

namespace Bentley.Deliverables.Login
{
    /// <summary>A window's rectangle in screen coordinates, as GetWindowRect fills it.</summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct RECT
    {
        public int Left;
        public int Top;
        public int Right;
        public int Bottom;
    }
}
