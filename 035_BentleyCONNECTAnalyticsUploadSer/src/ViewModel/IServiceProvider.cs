/*
 * Imports the COM service-provider interface by its GUID so code can ask a COM object for a
 * service.
 */
using System;
using System.Runtime.InteropServices;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel
{
    // https://msdn.microsoft.com/en-us/library/windows/desktop/ms686500(v=vs.85).aspx
    [ComImport, Guid("6d5140c1-7436-11ce-8034-00aa006009fa"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    interface IServiceProvider
    {
        /// <summary>
        /// The service comes back as a raw IUnknown, which the caller casts to the interface riid
        /// names.
        /// </summary>
        [return: MarshalAs(UnmanagedType.IUnknown)]
        object QueryService(ref Guid guidService, ref Guid riid);
    }
}
