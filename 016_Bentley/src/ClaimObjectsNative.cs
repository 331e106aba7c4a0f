using Bentley.ProjectWise.IdentityProviderRelyingParty.ClObjWrappers;

namespace Bentley
{
    public partial class ClaimStore
    {
        /// <summary>
        /// Adds the claim to the wrapped native claims identity.
        /// </summary>
        public unsafe void AddClaim(string key, string value)
        {
            var addClaim = (delegate* unmanaged[Cdecl]<IClaimsIdentity*, char*, char*, void>)m_claimsIdentity->Vtbl[0];
            fixed (char* pKey = key)
            fixed (char* pValue = value)
            {
                addClaim(m_claimsIdentity, pKey, pValue);
            }
        }

        /// <summary>
        /// Frees the wrapped native claims identity where this store owns it.
        /// </summary>
        private unsafe void Destruct()
        {
            if (m_freeWrappedObjectOnDestruct && m_claimsIdentity != null)
            {
                var destroy = (delegate* unmanaged[Cdecl]<IClaimsIdentity*, void>)m_claimsIdentity->Vtbl[1];
                destroy(m_claimsIdentity);
                m_claimsIdentity = null;
            }
        }
    }

    public partial class ClaimStoreCollection
    {
        /// <summary>
        /// Adds the native claims identity of the store to the wrapped native list.
        /// </summary>
        public unsafe void Add(Bentley.ProjectWise.IdentityProviderRelyingParty.Core.IClaimStore claimStore)
        {
            var add = (delegate* unmanaged[Cdecl]<IClaimsIdentityList*, IClaimsIdentity*, void>)m_claimsIdentityList->Vtbl[0];
            add(m_claimsIdentityList, ((ClaimStore)claimStore).GetWrappedClaimsIdentity());
        }
    }

    public partial class ClaimsIdentityBuilder
    {
        /// <summary>
        /// A store over a new native claims identity, which it frees.
        /// </summary>
        public unsafe Bentley.ProjectWise.IdentityProviderRelyingParty.Core.IClaimStore CreateClaimsIdentityWrapper()
        {
            var create = (delegate* unmanaged[Cdecl]<IClaimsIdentityFactory*, IClaimsIdentity*>)m_claimsIdentityFactory->Vtbl[0];
            return new ClaimStore(create(m_claimsIdentityFactory), true);
        }
    }
}
