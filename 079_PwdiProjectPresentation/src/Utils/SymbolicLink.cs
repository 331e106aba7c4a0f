/*
 * Creates and reads file symbolic links through native calls. IsWindows picks kernel32 on Windows
 * NT and libc on every other platform. On Windows, a link is resolved by opening the path and
 * asking for its final path. Elsewhere, readlink returns the stored target text.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

namespace PwdiProjectPresentation.Utils
{
    /// <summary>
    /// Symbolic links of files: kernel32 on Windows, libc elsewhere
    /// </summary>
    public static class SymbolicLink
    {
        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        static extern bool CreateSymbolicLink(string lpSymlinkFileName, string lpTargetFileName, int dwFlags);

        [DllImport("libc", SetLastError = true)]
        static extern int symlink(string target, string linkpath);

        [DllImport("libc", SetLastError = true)]
        static extern long readlink(string path, byte[] buf, long bufsiz);

        /// <summary>
        /// Only Win32NT counts as Windows. Every other platform id takes the libc path.
        /// </summary>
        static bool IsWindows { get { return System.Environment.OSVersion.Platform == PlatformID.Win32NT; } }

        /// <summary>
        /// Makes link a symbolic link to the file target
        /// </summary>
        public static bool CreateFileLink(string link, string target)
        {
            // A flags value of 0 makes a file link, not a directory link. Note that libc symlink
            // takes the target first, and it returns 0 on success.
            return IsWindows ? CreateSymbolicLink(link, target, 0) : symlink(target, link) == 0;
        }

        /// <summary>
        /// The file a symbolic link points to; null when the path is no symbolic link
        /// </summary>
        public static string GetTarget(string path)
        {
            if (IsWindows)
            {
                FileInfo info = new FileInfo(path);
                // A missing path or one without the reparse-point attribute yields null before any
                // handle is opened.
                if (!info.Exists || (info.Attributes & FileAttributes.ReparsePoint) == 0) return null;
                // This resolves the whole chain to the final file, which can differ from the
                // link's own stored target.
                return GetFinalPath(path);
            }
            byte[] buffer = new byte[4096];
            // readlink returns -1 when the path is missing or is not a link, and null follows. It
            // writes no terminating zero, so only the returned length is decoded.
            long length = readlink(path, buffer, buffer.Length);
            return length < 0 ? null : Encoding.UTF8.GetString(buffer, 0, (int)length);
        }

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        static extern IntPtr CreateFile(string lpFileName, uint dwDesiredAccess, uint dwShareMode, IntPtr lpSecurityAttributes, uint dwCreationDisposition, uint dwFlagsAndAttributes, IntPtr hTemplateFile);

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        static extern uint GetFinalPathNameByHandle(IntPtr hFile, StringBuilder lpszFilePath, uint cchFilePath, uint dwFlags);

        [DllImport("kernel32.dll")]
        static extern bool CloseHandle(IntPtr hObject);

        static string GetFinalPath(string path)
        {
            // FILE_SHARE_ALL combines read, write and delete sharing. Backup semantics lets
            // directories be opened as well.
            const uint OPEN_EXISTING = 3, FILE_SHARE_ALL = 7, FILE_FLAG_BACKUP_SEMANTICS = 0x02000000;
            // Access 0 opens the path only to query it, with no right to read or write data.
            IntPtr handle = CreateFile(path, 0, FILE_SHARE_ALL, IntPtr.Zero, OPEN_EXISTING, FILE_FLAG_BACKUP_SEMANTICS, IntPtr.Zero);
            // CreateFile signals failure with INVALID_HANDLE_VALUE, which is -1.
            if (handle == new IntPtr(-1)) return null;
            try
            {
                StringBuilder target = new StringBuilder(1024);
                // A return of 0 means the call failed. Flags 0 ask for the normalized path with a
                // drive letter.
                if (GetFinalPathNameByHandle(handle, target, (uint)target.Capacity, 0) == 0) return null;
                string result = target.ToString();
                // The long-path prefix is stripped. For example, \\?\C:\data\a.txt becomes
                // C:\data\a.txt.
                return result.StartsWith(@"\\?\") ? result.Substring(4) : result;
            }
            finally
            {
                // Runs on every exit after a successful open, including the early null return.
                CloseHandle(handle);
            }
        }
    }
}
