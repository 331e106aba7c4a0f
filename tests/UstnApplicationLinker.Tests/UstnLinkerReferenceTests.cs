/*
 * Tests UstnLinker's reference format. Model, element id and name are joined with '|' and split
 * back into the same parts. A value with no separator is read as the element id alone, with empty
 * model and name.
 */
using UstnApplicationLinker;
using Xunit;

namespace UstnApplicationLinker.Tests
{
    public class UstnLinkerReferenceTests
    {
        [Fact]
        public void ReferenceRoundTripsThroughItsParts()
        {
            string reference = UstnLinker.CreateReferenceFromParts("Default", "4711", "Pump");
            Assert.Equal("Default|4711|Pump", reference);

            UstnLinker.SplitReferenceIntoParts(reference, out string model, out string element, out string name);
            Assert.Equal("Default", model);
            Assert.Equal("4711", element);
            Assert.Equal("Pump", name);
        }

        [Fact]
        public void ALoneValueIsTheElementId()
        {
            UstnLinker.SplitReferenceIntoParts("4711", out string model, out string element, out string name);
            Assert.Equal("", model);
            Assert.Equal("4711", element);
            Assert.Equal("", name);
        }
    }
}
