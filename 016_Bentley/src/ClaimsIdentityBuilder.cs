using Bentley.ProjectWise.IdentityProviderRelyingParty.ClObjWrappers;
using Bentley.ProjectWise.IdentityProviderRelyingParty.Core;
using System.Security.Claims;

namespace Bentley
{
    /// <summary>
    /// ClaimsIdentityBuilder class file.
    /// </summary>
    public partial class ClaimsIdentityBuilder : IClaimsIdentityBuilder
    {
        /// <summary>
        /// The claimsIdentityFactory.
        /// </summary>
        private unsafe IClaimsIdentityFactory* m_claimsIdentityFactory;

        /// <summary>
        /// Initializes a new instance of the <see cref="ClaimsIdentityBuilder"/> class.
        /// </summary>
        /// <param name="claimsIdentityFactory">claimsIdentityFactory</param>
        public unsafe ClaimsIdentityBuilder(IClaimsIdentityFactory* claimsIdentityFactory)
        {
            this.m_claimsIdentityFactory = claimsIdentityFactory;
        }
    }
}
