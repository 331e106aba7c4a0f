using System;
namespace Bentley
{
    public class ClaimMapping : IClaimMapping
    {
        /// <summary>
        /// The assembled string of the claim type.
        /// </summary>
        protected string m_claimTypeUri;
        /// <summary>
        /// A part of claimTypeUri such as "usernameIdentifierclaim"
        /// </summary>
        protected string m_claimTypeKey;

        public ClaimMapping(string claimTypeUri, string claimTypeKey)
        {
            this.ClaimTypeUri = claimTypeUri;
            this.ClaimTypeKey = claimTypeKey;

        }
        #region IClaimMapping Members

        /// <summary>
        /// The assembled string of the claim type.
        /// </summary>
        public virtual String ClaimTypeUri
        {
            get
            {
                return this.m_claimTypeUri;
            }

            set
            {
                this.m_claimTypeUri = value;
            }
        }

        /// <summary>
        /// A part of claimTypeUri such as "usernameIdentifierclaim"
        /// </summary>
        public virtual String ClaimTypeKey
        {
            get
            {
                return this.m_claimTypeKey;
            }

            set
            {
                this.m_claimTypeKey = value;
            }
        }
        #endregion
    }
}
