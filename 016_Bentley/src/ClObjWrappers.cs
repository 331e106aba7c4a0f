using System;
using System.Runtime.InteropServices;

// The native relying-party module's claims objects, as the managed wrappers see them (their C++ definitions were not
// shipped): each starts with a table of its functions. The native module hands them in; it is not part of this tree.
namespace Bentley.ProjectWise.IdentityProviderRelyingParty.ClObjWrappers
{
    /// <summary>
    /// A native claims identity: AddClaim(self, key, value), Destroy(self).
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public unsafe struct IClaimsIdentity
    {
        public IntPtr* Vtbl;
    }

    /// <summary>
    /// A native list of claims identities: Add(self, identity).
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public unsafe struct IClaimsIdentityList
    {
        public IntPtr* Vtbl;
    }

    /// <summary>
    /// A native maker of claims identities: Create(self).
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public unsafe struct IClaimsIdentityFactory
    {
        public IntPtr* Vtbl;
    }
}
