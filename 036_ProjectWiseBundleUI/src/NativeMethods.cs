/*
 * Declares a path-validation status enum and P/Invoke signatures for Windows logon and handle
 * calls, plus functions from a custom actions library that read settings for a given dmskrnl
 * location. Each pwsetup_ function returns a UInt32 status and writes text into caller-supplied
 * StringBuilder buffers, whose sizes are passed alongside them. A token obtained from LogonUser is
 * a Win32 handle that is released through CloseHandle.
 */
using System;
using System.Text;
using System.Runtime.InteropServices;


namespace ProjectWiseBundleUI
{
    /// <summary>
    /// Prerequisite system validation path status.
    /// </summary>
    enum PathValidation
    {
        /// <summary>
        /// Path is valid.
        /// </summary>
        Valid = 0,

        /// <summary>
        /// Path is empty.
        /// </summary>
        Empty = 1,

        /// <summary>
        /// Path contains invalid characters.
        /// </summary>
        InvalidCharacters = 2,

        /// <summary>
        /// Path is rooted to a non-existent drive.
        /// </summary>
        InvalidDrive = 3,

        /// <summary>
        /// Path is not a well-formed path (e.g. illegal colons)
        /// </summary>
        InvalidPath = 4
    };

    /// <summary>
    /// Holds extern declarations only, and each attribute sets how its call is marshalled.
    /// </summary>
    internal static class NativeMethods
    {
        /// <summary>
        /// CharSet.Unicode binds this to LogonUserW. The caller allocates and frees the unmanaged
        /// password pointer, and SetLastError lets Marshal.GetLastWin32Error report why a false
        /// return failed.
        /// </summary>
        [DllImport("advapi32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern bool LogonUser(String username, String domain, IntPtr password,
                int logonType, int logonProvider, ref IntPtr token);

        /// <summary>
        /// MarshalAs Bool maps the 4-byte Win32 BOOL result.
        /// </summary>
        [DllImport("kernel32.dll", CharSet = CharSet.Auto)]
        [return: MarshalAs(UnmanagedType.Bool)]
        public static extern bool CloseHandle(IntPtr handle);

        /// <summary>
        /// Fills the location buffer and both cache limits passed by reference, so each
        /// StringBuilder's capacity should be at least its size argument.
        /// </summary>
        [DllImport("CustomActions-x86.dll", CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Unicode)]
        public static extern UInt32 pwsetup_RetrieveAzureCacheLocation(String dmskrnlLocation, 
                StringBuilder azureCacheLocation, int azureCacheLocationSize, ref UInt64 azureCacheMaxCount, ref UInt64 azureCacheMaxSize);

        /// <summary>
        /// Follows the same buffer convention with a single output string.
        /// </summary>
        [DllImport("CustomActions-x86.dll", CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Unicode)]
        public static extern UInt32 pwsetup_GetFileAccessTokenFilterValue(String dmskrnlLocation, StringBuilder fileAccessTokenFilter, int fileAccessTokenFilterSize);

        /// <summary>
        /// Takes no location and only writes the common name into the buffer.
        /// </summary>
        [DllImport("CustomActions-x86.dll", CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Unicode)]
        public static extern UInt32 pwsetup_SelectCertificateCommonName(StringBuilder certificateCommonName, int certificateCommonNameSize);

        /// <summary>
        /// Writes an integer through secureConnection alongside the common-name buffer.
        /// </summary>
        [DllImport("CustomActions-x86.dll", CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Unicode)]
        public static extern UInt32 pwsetup_RetrieveSecureConnection(String dmskrnlLocation,  ref int secureConnection, StringBuilder certificateCommonName, int certificateCommonNameSize);

        /// <summary>
        /// Takes two output buffers, each followed by its own size.
        /// </summary>
        [DllImport("CustomActions-x86.dll", CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Unicode)]
        public static extern UInt32 pwsetup_GetStorageNameAndLocation(String dmskrnlLocation, StringBuilder storageLocationName, int storageLocationNameSize, 
                StringBuilder storageLocation, int storageLocationSize);
    }
}
