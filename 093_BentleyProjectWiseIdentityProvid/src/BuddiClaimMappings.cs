using System.Collections.Generic;
using System.Configuration;

namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    /// <summary>
    /// This class represents <c>BuddiClaimMappingsSection</c> configuration section.
    /// </summary>
    internal sealed class BuddiClaimMappings : ConfigurationSection
    {
        [ConfigurationProperty("ClaimMappings", IsDefaultCollection = true)]
        internal BuddiClaimsCollection ClaimMappings
        {
            get
            {
                return ((BuddiClaimsCollection)base["ClaimMappings"]);
            }
        }

        /// <summary>
        /// List of claiming mapping from reader.
        /// </summary>
        internal IEnumerable<ImsClaimMapping> ImsClaimMappings
        {
            get
            {
                for (int i = 0; i < ClaimMappings.Count; i++)
                {
                    yield return new ImsClaimMapping(ClaimMappings[i].ClaimTypeUri, ClaimMappings[i].ClaimTypeKey, ClaimMappings[i].SearchResultField);
                }
            }
        }
    }

    /// <summary>
    /// Represents a collection of Claim elements in the buddi claimMappings section.
    /// </summary>
    [ConfigurationCollection(typeof(ClaimConfigElement), AddItemName = "Claim", CollectionType = ConfigurationElementCollectionType.BasicMap)]
    internal sealed class BuddiClaimsCollection : ConfigurationElementCollection
    {
        /// <summary>
        /// Gets or sets the claim element at the specified index.
        /// </summary>
        internal new ClaimConfigElement this[int index]
        {
            get
            {
                return (ClaimConfigElement)BaseGet(index);
            }

            set
            {
                if (BaseGet(index) != null)
                {
                    BaseRemoveAt(index);
                }

                BaseAdd(index, value);
            }
        }

        internal void Add(ClaimConfigElement claimConfigElement)
        {
            BaseAdd(claimConfigElement);
        }

        internal void Clear()
        {
            BaseClear();
        }

        /// <summary>
        /// When overridden in a derived class, creates a new <see cref="T:System.Configuration.ConfigurationElement"></see>.
        /// </summary>
        /// <returns>
        /// A newly created <see cref="T:System.Configuration.ConfigurationElement"></see>.
        /// </returns>
        protected override ConfigurationElement CreateNewElement()
        {
            return new ClaimConfigElement();
        }

        /// <summary>
        /// Gets the element key for a specified configuration element.
        /// </summary>
        /// <param name="element">The <see cref="T:System.Configuration.ConfigurationElement"></see> to return the key for.</param>
        /// <returns>
        /// An <see cref="T:System.Object"></see> that acts as the key for the specified <see cref="T:System.Configuration.ConfigurationElement"></see>.
        /// </returns>
        protected override object GetElementKey(ConfigurationElement element)
        {
            return ((ClaimConfigElement)element).ClaimTypeKey;
        }

        internal void Remove(int index)
        {
            BaseRemoveAt(index);
        }

        internal void Remove(string key)
        {
            BaseRemove(key);
        }
    }
}
