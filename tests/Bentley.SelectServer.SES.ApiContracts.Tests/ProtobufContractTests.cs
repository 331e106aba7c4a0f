/*
 * Round-trips an AvailableEntitlement holding a ProductFull through protobuf-net and checks that
 * every product field survives. It then reads a fixed byte message in the layout used before
 * ProductFull's own fields were numbered, and checks that it still yields a ProductFull with Id,
 * FeatureString and Quantity set and no display name.
 */
using System;
using System.IO;
using ProtoBuf;
using Xunit;

namespace Bentley.SelectServer.SES.ApiContracts.Tests
{
    public class ProtobufContractTests
    {
        [Fact]
        public void AFullProductKeepsItsFieldsOverTheChannelAndAnOldMessageReadsAsBefore()
        {
            var message = new MemoryStream();
            Serializer.Serialize(message, new AvailableEntitlement
            {
                Product = new ProductFull { Id = 1001, FeatureString = "STD", DisplayName = "Designer", ProductType = "Connect", SecurableId = new Guid("11111111-2222-3333-4444-555555555555") },
                Quantity = 3
            });
            // Rewinds the stream so that Deserialize reads from the start of what was written.
            message.Position = 0;
            var product = Serializer.Deserialize<AvailableEntitlement>(message).Product;

            Assert.Equal(1001, product.Id);
            Assert.Equal("STD", product.FeatureString);
            Assert.Equal("Designer", product.DisplayName);
            Assert.Equal("Connect", product.ProductType);
            Assert.Equal(new Guid("11111111-2222-3333-4444-555555555555"), product.SecurableId);

            // A message of the product's id and feature string alone, as written before its own fields were numbered
            var old = Serializer.Deserialize<AvailableEntitlement>(new MemoryStream(new byte[] { 0x0A, 0x0B, 0xA2, 0x1F, 0x00, 0x08, 0xE9, 0x07, 0x12, 0x03, 0x53, 0x54, 0x44, 0x10, 0x03 }));
            // Even a message in the old layout reads back as the ProductFull subtype.
            Assert.IsType<ProductFull>(old.Product);
            Assert.Equal(1001, old.Product.Id);
            Assert.Equal("STD", old.Product.FeatureString);
            Assert.Null(old.Product.DisplayName);
            Assert.Equal(3, old.Quantity);
        }
    }
}
