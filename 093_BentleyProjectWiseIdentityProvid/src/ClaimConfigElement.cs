using System.Configuration;

namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    /// <summary>
    /// Represents Claim configuratino section in the buddi.sts.re.config file.
    /// </summary>
    internal sealed class ClaimConfigElement : ConfigurationElement
    {
        /// <summary>
        /// The default constructor.
        /// </summary>
        internal ClaimConfigElement()
        {
        }

        /// <summary>
        /// Constructor initializing with default values.
        /// </summary>
        /// <param name="claimTypeUri">Claim type uri.</param>
        /// <param name="claimTypeKey">Simple claim name</param>
        /// <param name="searchResultField">Value of claim.</param>
        internal ClaimConfigElement(string claimTypeUri, string claimTypeKey, string searchResultField)
        {
            ClaimTypeUri = claimTypeUri;
            ClaimTypeKey = claimTypeKey;
            SearchResultField = searchResultField;
        }

        /// <summary>
        /// The kind of claim this object represents.
        /// </summary>
        [ConfigurationProperty("key", DefaultValue = "", IsRequired = true, IsKey = true)]
        internal string ClaimTypeKey
        {
            get
            {
                return (string)this["key"];
            }

            set
            {
                this["key"] = value;
            }
        }

        /// <summary>
        /// A unique resource identifier for the type of claim.
        /// </summary>
        [ConfigurationProperty("uri", DefaultValue = "", IsRequired = true, IsKey = false)]
        internal string ClaimTypeUri
        {
            get
            {
                return (string)this["uri"];
            }

            set
            {
                this["uri"] = value;
            }
        }

        /// <summary>
        /// Value of claim.
        /// </summary>
        [ConfigurationProperty("searchResultField", DefaultValue = "", IsRequired = true, IsKey = false)]
        internal string SearchResultField
        {
            get
            {
                return (string)this["searchResultField"];
            }

            set
            {
                this["searchResultField"] = value;
            }
        }
    }
}
