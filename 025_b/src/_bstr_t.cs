/*
 * Declares an opaque 8-byte native type whose Release passes its pointer to Module1.ReleaseBstr.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

#pragma warning disable 1591

[StructLayout(LayoutKind.Sequential, Size = 8)]
[NativeCppClass]
unsafe internal struct _bstr_t
{
    public static unsafe void Release(_bstr_t* bstr)
    {
        Module1.ReleaseBstr(bstr);
    }
}
