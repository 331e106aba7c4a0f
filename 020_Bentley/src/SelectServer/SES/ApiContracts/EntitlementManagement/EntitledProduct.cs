using System;
using System.Runtime.Serialization;

namespace Bentley.SelectServer.SES.ApiContracts.EntitlementManagement
{
    /// <summary>
    /// A product in a group, with Country ISO code
    /// </summary>
    [Serializable]
    [DataContract]
    public class EntitledProduct : Product
    {
        /// <summary>
        /// The country iso code the product is active.
        /// </summary>
        [DataMember]
        public string? CountryIso { get; set; }
        /// <summary>
        /// Dummy constructor
        /// </summary>
        public EntitledProduct() { }
        /// <summary>
        /// Clone constructor
        /// </summary>
        public EntitledProduct(EntitledProduct product) : base(product)
        {
            CountryIso = product.CountryIso;
        }
    }
}
