using Bentley.ProjectWise.IdentityProviderRelyingParty.ClObjWrappers;
using Bentley.ProjectWise.IdentityProviderRelyingParty.Core;

namespace Bentley
{
    /// <summary>
    /// The ClaimStoreCollection class.
    /// </summary>
    public partial class ClaimStoreCollection : IClaimStoreCollection
    {
        /// <summary>
        /// The claimsIdentityList.
        /// </summary>
        private unsafe IClaimsIdentityList* m_claimsIdentityList;
        /// <summary>
        /// Initializes a new instance of the <see cref="ClaimStoreCollection"/> class.
        /// @param[in] claimsIdentityList The collection of ClaimsIdentity objects
        /// that will reside in the created ClaimStoreCollection.
        /// </summary>
        public unsafe ClaimStoreCollection(IClaimsIdentityList* claimsIdentityList)
        {
            this.m_claimsIdentityList = claimsIdentityList;
        }
    }
}
