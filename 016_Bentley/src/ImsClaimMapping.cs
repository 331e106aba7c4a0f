using System.Linq;
namespace Bentley
{
    public class ImsClaimMapping : ClaimMapping, IImsClaimMapping 
    {
        private string m_searchResultField;
        #region IImsClaimMapping Members
        /// <summary>
        ///  The name in response from IMS Search API which indicates the user's particular trait or characteristic in the PW theme
        /// </summary>
        public virtual string SearchResultField
        {
            get
            {
                return this.m_searchResultField;
            }
            set
            {
                this.m_searchResultField = value;
            }
        }

        #endregion
    }
}
