/*
 * Declares the native dmscli entry point that makes a DMS session handle current, which
 * PersistenceProvider.GetProxy calls before each forwarded request.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using System.Security;

internal class NativeMethods
{
    [DllImport("dmscli", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [
        MethodImpl(
            MethodImplOptions.Unmanaged
        )
    ]
    [SuppressUnmanagedCodeSecurity()]
    public static extern Int32
    aaApi_SetCurrentSession2(
        UInt64 session
    );
};
