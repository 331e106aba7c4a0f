/*
 * Checks that Symbology reads an area element's name, fill and outline colours, transparency and
 * weight, and that it rejects a colour component above 255; Parse wraps the snippet in a root
 * element and returns that element's first child.
 */
using System.Xml;
using Bentley.ECOM.ProjectWiseProvider.Spatial;
using Xunit;

namespace Bentley.ECOM.ProjectWiseProvider.Spatial.Tests
{
    public class SymbologyTests
    {
        private static XmlNode Parse(string xml)
        {
            XmlDocument document = new XmlDocument();
            document.LoadXml("<symbologies>" + xml + "</symbologies>");
            return document.DocumentElement.FirstChild;
        }

        [Fact]
        public void Symbology_ReadsFillAndOutline()
        {
            Symbology symbology = new Symbology(Parse(
                "<area name=\"Parcels\"><fill r=\"255\" g=\"0\" b=\"1\" transparency=\"50\"/><outline r=\"0\" g=\"2\" b=\"0\" weight=\"3\"/></area>"));

            Assert.Equal("Parcels", symbology.Name);
            Assert.Equal(Symbology.ColorFromRGB(255, 0, 1), symbology.FillColor);
            // ColorFromRGB packs red into the low byte and blue into the third byte, so r 255 and
            // b 1 give 0x010000 | 255.
            Assert.Equal(0x010000 | 255, symbology.FillColor);
            Assert.Equal(Symbology.ColorFromRGB(0, 2, 0), symbology.OutlineColor);
            // The exact value would be 127.5, and it is cut down to 127, not rounded up.
            Assert.Equal(127, symbology.Transparency); // 50 per cent of the full 255
            Assert.Equal(3, symbology.Weight);
        }

        [Fact]
        public void Symbology_RefusesAColourOutOfRange()
        {
            Assert.Throws<InvalidRGBException>(() => new Symbology(Parse("<area><fill r=\"256\" g=\"0\" b=\"0\"/></area>")));
        }
    }
}
