/*
 * Wraps a native IClaimsIdentity pointer behind IClaimStore, keeping the pointer and an ownership
 * flag as given to the constructor and handing the pointer back unchanged. Cleanup follows the
 * standard Dispose pattern, where only a call with disposing set to true reaches Destruct.
 */
using System;

using Bentley.ProjectWise.IdentityProviderRelyingParty.ClObjWrappers;
using Bentley.ProjectWise.IdentityProviderRelyingParty.Core;

namespace Bentley
{
  
  public partial class ClaimStore : IClaimStore, IDisposable
  {
    /// <summary>
    /// Raw unmanaged pointer, copied as is from the constructor; the garbage collector neither
    /// tracks nor frees what it points to.
    /// </summary>
    private unsafe IClaimsIdentity* m_claimsIdentity;
    private bool m_freeWrappedObjectOnDestruct;

    public unsafe IClaimsIdentity* GetWrappedClaimsIdentity()
    {
        return this.m_claimsIdentity;
    }

    public unsafe ClaimStore(IClaimsIdentity* claimsIdentity, bool freeWrappedObjectOnDestruct)
    {
      this.m_claimsIdentity = claimsIdentity;
      this.m_freeWrappedObjectOnDestruct = freeWrappedObjectOnDestruct;
    }

    protected virtual void Dispose(bool disposing)
    {
      // A call with disposing false does nothing here.
      if (disposing)
        this.Destruct();
    }

    public void Dispose()
    {
      this.Dispose(true);
      // Tells the runtime not to finalize this object, since cleanup already ran through Destruct.
      GC.SuppressFinalize(this);
    }
  }
}
