/*
 * Identifies a product by its numeric id and feature string. Equality and hashing let instances
 * work as keys in sets and dictionaries, and ProtoInclude tag 500 lets protobuf carry a
 * ProductFull through a Product-typed field.
 */
using ProtoBuf;
using System;
using System.Runtime.Serialization;

namespace Bentley.SelectServer.SES.ApiContracts
{
    /// <summary>
    /// Product information
    /// </summary>
    [Serializable]
    [DataContract]
    [ProtoContract]
    [ProtoInclude(500, typeof(ProductFull))]
    public class Product
    {
        /// <summary>
        /// The product Id
        /// </summary>
        [DataMember]
        [ProtoMember(1)]
        public int Id { get; set; }
        /// <summary>
        /// The product Feature String
        /// </summary>
        [DataMember]
        [ProtoMember(2)]
        public string? FeatureString { get; set; }

        /// <inheritdoc/>
        public override bool Equals(object? obj)
        {
            // Any Product subtype is accepted, so a ProductFull equals a plain Product with the
            // same id and feature string; its extra fields are ignored.
            if (obj is not Product otherProduct)
                return false;

            return Id == otherProduct.Id
                   && FeatureStringCompare.Equal(FeatureString, otherProduct.FeatureString);
        }

        /// <inheritdoc/>
        public override int GetHashCode()
        {
            // Null and empty both hash to 0, and other strings use the same case-insensitive
            // ordinal rule as Equals, so equal products get equal hashes; for example, Id 7 with
            // "ABC" or with "abc" both give 7 XOR the same string hash.
            var featureStringHashCode = string.IsNullOrEmpty(FeatureString) ? 0 : StringComparer.OrdinalIgnoreCase.GetHashCode(FeatureString);
            return Id ^ featureStringHashCode;
        }
        /// <summary>
        /// Constructor
        /// </summary>
        public Product()
        {
            
        }
        /// <summary>
        /// Constructor
        /// </summary>
        public Product(Product product)
        {
            Id = product.Id;
            FeatureString = product.FeatureString;
        }

        private static class FeatureStringCompare
        {
            public static bool Equal(string? featureString1, string? featureString2)
            {
                // Null is treated as empty, so null and "" compare equal.
                if (featureString1 == null)
                    featureString1 = string.Empty;

                if (featureString2 == null)
                    featureString2 = string.Empty;

                return string.Equals(featureString1, featureString2, StringComparison.OrdinalIgnoreCase);
            }
        }
    }
}
