/*
 * Checks that a string property reports no length until SetStringPropertyLength stores one, and
 * then reports that same value.
 */
using Bentley.CS.Shared;
using Bentley.ECObjects.Schema;
using Xunit;

namespace Bentley.CS.Shared.Tests
{
    public class CustomAttributesSchemaHelpersTests
    {
        [Fact]
        public void StringPropertyLength_IsWrittenAndReadBack_AndAbsentUntilSet()
        {
            IECProperty property = new ECProperty("Description", Bentley.ECObjects.ECObjects.StringType);
            long length;

            // A fresh property has no length yet, so the Try call returns false.
            Assert.False(CustomAttributesSchemaHelpers.TryGetStringPropertyLength(property, out length));

            CustomAttributesSchemaHelpers.SetStringPropertyLength(property, 255);

            Assert.True(CustomAttributesSchemaHelpers.TryGetStringPropertyLength(property, out length));
            Assert.Equal(255, length);
        }
    }
}
