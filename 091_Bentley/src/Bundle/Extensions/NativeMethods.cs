/*
 * Declares the msi.dll MsiLocateComponent import and the one install state that callers compare
 * against; a null path buffer with size 0 asks only for the component's state.
 */
using System.Runtime.InteropServices;

namespace Bentley.Bundle.Extensions
{
    internal static class NativeMethods
    {
        public enum MsiInstallState
        {
            Local = 3,
        }

        /// <summary>
        /// https://learn.microsoft.com/en-us/windows/win32/api/msi/nf-msi-msilocatecomponenta?redirectedfrom=MSDN
        /// </summary>
        [DllImport("msi.dll", EntryPoint = "MsiLocateComponent", CharSet = CharSet.Unicode)]
        public static extern MsiInstallState MsiLocateComponent(string component, string path, ref uint pathSize);
    }
}
