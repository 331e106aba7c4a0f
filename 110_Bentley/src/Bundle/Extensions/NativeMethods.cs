/*
 * Declares a P/Invoke binding to the Windows Installer MsiLocateComponent function, with the one
 * install state value callers compare against.
 */
using System.Runtime.ConstrainedExecution;
using System.Runtime.InteropServices;

namespace Bentley.Bundle.Extensions
{
    static class NativeMethods
    {
        public enum MsiInstallState
        {
            Local = 3
        }

        /// <summary>
        /// pathSize gives the path buffer length in characters and is updated by the call.
        /// </summary>
        [DllImport("msi.dll", CharSet = CharSet.Unicode)]
        public static extern MsiInstallState MsiLocateComponent(string component, string path, ref uint pathSize);
    }
}
