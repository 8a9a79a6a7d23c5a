// Stand-in for SharpKml (namespace SharpKml.Base): the element base, coordinates, colours, and the
// serializer and parser that write and read KML 2.2 XML.
using System;
using System.Globalization;
using System.IO;
using System.Xml;
using System.Xml.Linq;

namespace SharpKml.Base
{
    /// <summary>Base of every KML element.</summary>
    public abstract class Element
    {
    }

    /// <summary>A KML position: latitude and longitude in degrees (written longitude first, as KML orders them).</summary>
    public class Vector
    {
        public Vector(double latitude, double longitude)
        {
            Latitude = latitude;
            Longitude = longitude;
        }

        public double Latitude { get; set; }

        public double Longitude { get; set; }

        public double? Altitude { get; set; }
    }

    /// <summary>A KML colour, written as aabbggrr hex.</summary>
    public struct Color32
    {
        public Color32(byte alpha, byte blue, byte green, byte red)
        {
            Alpha = alpha;
            Blue = blue;
            Green = green;
            Red = red;
        }

        public byte Alpha { get; }

        public byte Blue { get; }

        public byte Green { get; }

        public byte Red { get; }

        internal static Color32 Parse(string text)
        {
            uint abgr = uint.Parse(text.Trim().TrimStart('#'), NumberStyles.HexNumber, CultureInfo.InvariantCulture);
            return new Color32((byte)(abgr >> 24), (byte)(abgr >> 16), (byte)(abgr >> 8), (byte)abgr);
        }

        public override string ToString() => $"{Alpha:x2}{Blue:x2}{Green:x2}{Red:x2}";
    }

    /// <summary>Writes an element (and everything below it) as KML XML.</summary>
    public class Serializer
    {
        public string Xml { get; private set; }

        public void Serialize(Element root)
        {
            Xml = KmlXml.Write(root).ToString(SaveOptions.DisableFormatting);
        }

        internal static void Save(Element root, Stream stream)
        {
            var settings = new XmlWriterSettings { Indent = true, CloseOutput = false, Encoding = new System.Text.UTF8Encoding(false) };
            using (XmlWriter writer = XmlWriter.Create(stream, settings))
                new XDocument(KmlXml.Write(root)).Save(writer);
        }
    }

    /// <summary>Reads KML XML; Root is the outermost element read (a Kml, or any element written on its own).</summary>
    public class Parser
    {
        public Element Root { get; private set; }

        public void Parse(Stream input)
        {
            var settings = new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null };
            using (XmlReader reader = XmlReader.Create(input, settings))
                Root = KmlXml.Read(XElement.Load(reader));
        }

        /// <summary>
        /// Parses KML text. Elements are matched by their local names, so text written without the KML
        /// namespace (namespaces false) reads the same as a full document.
        /// </summary>
        public void ParseString(string xml, bool namespaces)
        {
            using (var reader = new StringReader(xml))
            using (XmlReader xmlReader = XmlReader.Create(reader, new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null }))
                Root = KmlXml.Read(XElement.Load(xmlReader));
        }
    }
}
