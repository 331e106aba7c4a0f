/*
 * Flattens one product into a record tagged with a country code; FromProductFull builds it by
 * copying the product's fields and adding the given country.
 */
using System;

namespace Bentley.SelectServer.SES.ApiContracts.EntitlementManagement
{
    public class RestrictedProduct
    {
        public int ProductId { get; set; }
        public string FeatureString { get; set; }
        /// <summary>
        /// FromProductFull fills this from the product's DisplayName.
        /// </summary>
        public string ProductName { get; set; }
        public string ProductType { get; set; }
        public Guid SecurableId { get; set; }
        /// <summary>
        /// Comes from the countryIso argument, not the product, so one product can give one record
        /// per country.
        /// </summary>
        public string CountryIso { get; set; }

        /// <summary>
        /// Useful method to create a new RestrictedProduct
        /// </summary>
        /// <param name="product">Product</param>
        /// <param name="countryIso">CountryIso</param>
        /// <returns>RestrictedProduct</returns>
        public static RestrictedProduct FromProductFull(ProductFull product, string countryIso)
        {
            // Copies values without checking them, so countryIso is stored as given, even null or
            // empty.
            return new RestrictedProduct()
            {
                ProductId = product.Id,
                FeatureString = product.FeatureString,
                ProductName = product.DisplayName,
                ProductType = product.ProductType,
                SecurableId = product.SecurableId,
                CountryIso = countryIso
            };
        }
    }
}
