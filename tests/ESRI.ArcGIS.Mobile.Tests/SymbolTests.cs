/*
 * Wraps a Symbol in a Style document so that XmlSerializer writes and reads it as one element
 * among others. Each test serializes into a StringBuilder through an XmlWriter, deserializes from
 * a StringReader, and compares paint operations, widths, colours, transparency and the sibling
 * Name.
 */
using System.Drawing;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Serialization;
using Xunit;

namespace ESRI.ArcGIS.Mobile.Tests
{
    /// <summary>
    /// Symbols saved with the XML serializer, inside a larger document, and read back.
    /// </summary>
    public class SymbolTests
    {
        /// <summary>
        /// XmlSerializer needs a public type with a public parameterless constructor and public
        /// read-write properties, which this nested class provides.
        /// </summary>
        public class Style
        {
            public Symbol Symbol { get; set; }
            public string Name { get; set; }
        }

        [Fact]
        public void SymbolWithTwoOperationsRoundTripsInsideADocument()
        {
            // The third argument is the line's transparency in percent; 0 leaves the blue line
            // below opaque.
            Symbol symbol = new Symbol(new StrokePaintOperation(Color.Red, 3, 50));
            symbol.Add(new StrokePaintOperation(Color.Blue, 5, 0));
            XmlSerializer serializer = new XmlSerializer(typeof(Style));
            StringBuilder xml = new StringBuilder();
            // The writer is disposed before the text is read, so everything it buffered reaches
            // the StringBuilder.
            using (XmlWriter writer = XmlWriter.Create(xml))
            {
                serializer.Serialize(writer, new Style { Symbol = symbol, Name = "poles" });
            }

            Style read = (Style)serializer.Deserialize(new StringReader(xml.ToString()));
            // Both operations come back, in the order they were added.
            Assert.Equal(2, read.Symbol.Count);
            StrokePaintOperation red = (StrokePaintOperation)read.Symbol[0], blue = (StrokePaintOperation)read.Symbol[1];
            Assert.Equal(3, red.LineWidth);
            // The line's 50% transparency is kept.
            Assert.Equal(127, red.LineColor.A);
            Assert.Equal(5, blue.LineWidth);
            Assert.Equal(Color.Blue.ToArgb(), blue.LineColor.ToArgb());
            // Name follows Symbol in the document, so reading it shows the symbol's XML did not
            // swallow its sibling.
            Assert.Equal("poles", read.Name);
        }

        [Fact]
        public void FillTransparencyRoundTrips()
        {
            // Black outline 1 wide and opaque, green fill at 50 percent transparency.
            StrokeFillPaintOperation fill = new StrokeFillPaintOperation(Color.Black, 1, 0, Color.Green, 50);
            XmlSerializer serializer = new XmlSerializer(typeof(Style));
            StringBuilder xml = new StringBuilder();
            using (XmlWriter writer = XmlWriter.Create(xml))
            {
                serializer.Serialize(writer, new Style { Symbol = new Symbol(fill), Name = "parcels" });
            }

            Style read = (Style)serializer.Deserialize(new StringReader(xml.ToString()));
            // The fill is drawn half transparent, as before saving.
            Assert.Equal(fill.Brush.Color.ToArgb(), ((StrokeFillPaintOperation)read.Symbol[0]).Brush.Color.ToArgb());
        }
    }
}
