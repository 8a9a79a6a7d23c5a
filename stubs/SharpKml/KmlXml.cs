// Stand-in for SharpKml: the mapping between the KML classes and KML 2.2 XML, element by element, in the
// order the KML schema gives. Reading matches local names; elements this stand-in has no class for are skipped.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using SharpKml.Dom;
using SharpKml.Dom.Atom;
using SharpKml.Dom.Styles;

namespace SharpKml.Base
{
    internal static class KmlXml
    {
        internal static readonly XNamespace Ns = "http://www.opengis.net/kml/2.2";
        internal static readonly XNamespace AtomNs = "http://www.w3.org/2005/Atom";

        private static string Text(double value) => value.ToString("R", CultureInfo.InvariantCulture);

        private static XElement Leaf(string name, object value) => value == null ? null : new XElement(Ns + name, value);

        private static XElement Bool(string name, bool? value) => value == null ? null : new XElement(Ns + name, value.Value ? "1" : "0");

        internal static XElement Write(Element element)
        {
            switch (element)
            {
                case Kml kml:
                    return new XElement(Ns + "kml", new XAttribute(XNamespace.Xmlns + "atom", AtomNs),
                        kml.Hint == null ? null : new XAttribute("hint", kml.Hint),
                        kml.Feature == null ? null : Write(kml.Feature));
                case Feature feature:
                    return WriteFeature(feature);
                case Geometry geometry:
                    return WriteGeometry(geometry);
                case Style style:
                    return WriteStyle(style);
                case ColorStyle colorStyle:
                    return WriteColorStyle(colorStyle);
                case ExtendedData extendedData:
                    return new XElement(Ns + "ExtendedData", extendedData.Data.Select(d => new XElement(Ns + "Data",
                        Id(d), d.Name == null ? null : new XAttribute("name", d.Name),
                        Leaf("displayName", d.DisplayName), new XElement(Ns + "value", d.Value ?? ""))));
                default:
                    throw new NotSupportedException("Cannot write " + element.GetType().Name);
            }
        }

        private static XAttribute Id(KmlObject o) => string.IsNullOrEmpty(o.Id) ? null : new XAttribute("id", o.Id);

        private static XElement WriteFeature(Feature feature)
        {
            string name = feature is Document ? "Document" : feature is Folder ? "Folder" : feature is Placemark ? "Placemark" : null;
            if (name == null) throw new NotSupportedException("Cannot write " + feature.GetType().Name);
            var x = new XElement(Ns + name, Id(feature),
                Leaf("name", feature.Name),
                Bool("visibility", feature.Visibility),
                feature.AtomAuthor == null ? null : new XElement(AtomNs + "author", new XElement(AtomNs + "name", feature.AtomAuthor.Name)),
                Leaf("address", feature.Address),
                feature.Description == null ? null : new XElement(Ns + "description", feature.Description.Text ?? ""),
                feature.StyleUrl == null ? null : new XElement(Ns + "styleUrl", feature.StyleUrl.OriginalString),
                feature.Styles.Select(Write),
                feature.ExtendedData == null ? null : Write(feature.ExtendedData));
            if (feature is Container container) x.Add(container.Features.Select(Write));
            if (feature is Placemark placemark && placemark.Geometry != null) x.Add(Write(placemark.Geometry));
            return x;
        }

        private static XElement Coordinates(IEnumerable<Vector> vectors)
        {
            return new XElement(Ns + "coordinates", string.Join(" ", vectors.Select(v =>
                Text(v.Longitude) + "," + Text(v.Latitude) + (v.Altitude.HasValue ? "," + Text(v.Altitude.Value) : ""))));
        }

        private static XElement WriteGeometry(Geometry geometry)
        {
            switch (geometry)
            {
                case Dom.Point point:
                    return new XElement(Ns + "Point", Id(point), point.Coordinate == null ? null : Coordinates(new[] { point.Coordinate }));
                case LineString line:
                    return new XElement(Ns + "LineString", Id(line), line.Coordinates == null ? null : Coordinates(line.Coordinates));
                case LinearRing ring:
                    return new XElement(Ns + "LinearRing", Id(ring), ring.Coordinates == null ? null : Coordinates(ring.Coordinates));
                case Dom.Polygon polygon:
                    return new XElement(Ns + "Polygon", Id(polygon),
                        polygon.OuterBoundary?.LinearRing == null ? null : new XElement(Ns + "outerBoundaryIs", Write(polygon.OuterBoundary.LinearRing)),
                        polygon.InnerBoundary.Where(b => b.LinearRing != null).Select(b => new XElement(Ns + "innerBoundaryIs", Write(b.LinearRing))));
                case MultipleGeometry multi:
                    return new XElement(Ns + "MultiGeometry", Id(multi), multi.Geometry.Where(g => g != null).Select(Write));
                default:
                    throw new NotSupportedException("Cannot write " + geometry.GetType().Name);
            }
        }

        private static XElement WriteStyle(Style style)
        {
            return new XElement(Ns + "Style", Id(style),
                style.Icon == null ? null : Write(style.Icon),
                style.Label == null ? null : Write(style.Label),
                style.Line == null ? null : Write(style.Line),
                style.Polygon == null ? null : Write(style.Polygon));
        }

        private static XElement WriteColorStyle(ColorStyle style)
        {
            string name = style is IconStyle ? "IconStyle" : style is LabelStyle ? "LabelStyle" : style is LineStyle ? "LineStyle" : "PolyStyle";
            var x = new XElement(Ns + name, Id(style),
                style.Color == null ? null : new XElement(Ns + "color", style.Color.Value.ToString()),
                style.ColorMode == null ? null : new XElement(Ns + "colorMode", style.ColorMode == ColorMode.Random ? "random" : "normal"));
            switch (style)
            {
                case IconStyle icon:
                    x.Add(icon.Scale == null ? null : Leaf("scale", Text(icon.Scale.Value)),
                        icon.Icon?.Href == null ? null : new XElement(Ns + "Icon", new XElement(Ns + "href", icon.Icon.Href.OriginalString)));
                    break;
                case LineStyle line:
                    x.Add(line.Width == null ? null : Leaf("width", Text(line.Width.Value)));
                    break;
                case PolygonStyle polygon:
                    x.Add(Bool("fill", polygon.Fill), Bool("outline", polygon.Outline));
                    break;
            }
            return x;
        }

        // Reading

        private static XElement Child(XElement x, string name) => x.Elements().FirstOrDefault(e => e.Name.LocalName == name);

        private static string ChildText(XElement x, string name) => Child(x, name)?.Value;

        private static double? Number(XElement x, string name)
        {
            string text = ChildText(x, name);
            return text == null ? (double?)null : double.Parse(text.Trim(), CultureInfo.InvariantCulture);
        }

        private static bool? ReadBool(XElement x, string name)
        {
            string text = ChildText(x, name)?.Trim();
            return text == null ? (bool?)null : text == "1" || text.Equals("true", StringComparison.OrdinalIgnoreCase);
        }

        internal static Element Read(XElement x)
        {
            switch (x.Name.LocalName)
            {
                case "kml":
                    return new Kml
                    {
                        Hint = (string)x.Attribute("hint"),
                        Feature = x.Elements().Select(Read).OfType<Feature>().FirstOrDefault()
                    };
                case "Document":
                case "Folder":
                case "Placemark":
                    return ReadFeature(x);
                case "Point":
                case "LineString":
                case "LinearRing":
                case "Polygon":
                case "MultiGeometry":
                    return ReadGeometry(x);
                case "Style":
                    return new Style
                    {
                        Id = (string)x.Attribute("id"),
                        Icon = (IconStyle)ReadColorStyle(Child(x, "IconStyle")),
                        Label = (LabelStyle)ReadColorStyle(Child(x, "LabelStyle")),
                        Line = (LineStyle)ReadColorStyle(Child(x, "LineStyle")),
                        Polygon = (PolygonStyle)ReadColorStyle(Child(x, "PolyStyle"))
                    };
                case "IconStyle":
                case "LabelStyle":
                case "LineStyle":
                case "PolyStyle":
                    return ReadColorStyle(x);
                case "ExtendedData":
                    var extendedData = new ExtendedData();
                    foreach (XElement d in x.Elements().Where(e => e.Name.LocalName == "Data"))
                    {
                        extendedData.AddData(new Data
                        {
                            Id = (string)d.Attribute("id"),
                            Name = (string)d.Attribute("name"),
                            DisplayName = ChildText(d, "displayName"),
                            Value = ChildText(d, "value")
                        });
                    }
                    return extendedData;
                default:
                    // SharpKml's parser keeps an element it has no class for as an UnknownElement
                    // on its parent, and saving writes it back. Here Read gives null and the
                    // callers pass over it, so reading and then writing loses that element.
                    return null;
            }
        }

        private static Feature ReadFeature(XElement x)
        {
            Feature feature;
            switch (x.Name.LocalName)
            {
                case "Document": feature = new Document(); break;
                case "Folder": feature = new Folder(); break;
                default: feature = new Placemark(); break;
            }
            feature.Id = (string)x.Attribute("id");
            feature.Name = ChildText(x, "name");
            feature.Visibility = ReadBool(x, "visibility");
            feature.Address = ChildText(x, "address");
            XElement author = Child(x, "author");
            if (author != null) feature.AtomAuthor = new Author { Name = ChildText(author, "name") };
            string description = ChildText(x, "description");
            if (description != null) feature.Description = new Description { Text = description };
            string styleUrl = ChildText(x, "styleUrl");
            if (styleUrl != null) feature.StyleUrl = new Uri(styleUrl.Trim(), UriKind.RelativeOrAbsolute);
            XElement extendedData = Child(x, "ExtendedData");
            if (extendedData != null) feature.ExtendedData = (ExtendedData)Read(extendedData);
            foreach (Element child in x.Elements().Select(Read))
            {
                switch (child)
                {
                    case StyleSelector style:
                        feature.AddStyle(style);
                        break;
                    case Feature childFeature when feature is Container container:
                        container.AddFeature(childFeature);
                        break;
                    case Geometry geometry when feature is Placemark placemark:
                        placemark.Geometry = geometry;
                        break;
                }
            }
            return feature;
        }

        private static List<Vector> ReadCoordinates(XElement x)
        {
            var vectors = new List<Vector>();
            string text = ChildText(x, "coordinates");
            if (text == null) return vectors;
            foreach (string tuple in text.Split(new[] { ' ', '\t', '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries))
            {
                string[] parts = tuple.Split(',');
                var vector = new Vector(double.Parse(parts[1], CultureInfo.InvariantCulture), double.Parse(parts[0], CultureInfo.InvariantCulture));
                if (parts.Length > 2 && parts[2].Length > 0) vector.Altitude = double.Parse(parts[2], CultureInfo.InvariantCulture);
                vectors.Add(vector);
            }
            return vectors;
        }

        private static CoordinateCollection Collection(IEnumerable<Vector> vectors)
        {
            var collection = new CoordinateCollection();
            foreach (Vector v in vectors) collection.Add(v);
            return collection;
        }

        private static Geometry ReadGeometry(XElement x)
        {
            Geometry geometry;
            switch (x.Name.LocalName)
            {
                case "Point":
                    geometry = new Dom.Point { Coordinate = ReadCoordinates(x).FirstOrDefault() };
                    break;
                case "LineString":
                    geometry = new LineString { Coordinates = Collection(ReadCoordinates(x)) };
                    break;
                case "LinearRing":
                    geometry = new LinearRing { Coordinates = Collection(ReadCoordinates(x)) };
                    break;
                case "Polygon":
                    var polygon = new Dom.Polygon();
                    XElement outer = Child(Child(x, "outerBoundaryIs") ?? new XElement("none"), "LinearRing");
                    if (outer != null) polygon.OuterBoundary = new OuterBoundary { LinearRing = (LinearRing)ReadGeometry(outer) };
                    foreach (XElement inner in x.Elements().Where(e => e.Name.LocalName == "innerBoundaryIs"))
                    {
                        XElement ring = Child(inner, "LinearRing");
                        if (ring != null) polygon.AddInnerBoundary(new InnerBoundary { LinearRing = (LinearRing)ReadGeometry(ring) });
                    }
                    geometry = polygon;
                    break;
                default:
                    var multi = new MultipleGeometry();
                    foreach (Element child in x.Elements().Select(Read))
                        if (child is Geometry part) multi.AddGeometry(part);
                    geometry = multi;
                    break;
            }
            geometry.Id = (string)x.Attribute("id");
            return geometry;
        }

        private static ColorStyle ReadColorStyle(XElement x)
        {
            if (x == null) return null;
            ColorStyle style;
            switch (x.Name.LocalName)
            {
                case "IconStyle":
                    string href = ChildText(Child(x, "Icon") ?? new XElement("none"), "href");
                    style = new IconStyle
                    {
                        Scale = Number(x, "scale"),
                        Icon = href == null ? null : new IconStyle.IconLink(new Uri(href.Trim(), UriKind.RelativeOrAbsolute))
                    };
                    break;
                case "LabelStyle":
                    style = new LabelStyle();
                    break;
                case "LineStyle":
                    style = new LineStyle { Width = Number(x, "width") };
                    break;
                default:
                    style = new PolygonStyle { Fill = ReadBool(x, "fill"), Outline = ReadBool(x, "outline") };
                    break;
            }
            style.Id = (string)x.Attribute("id");
            string color = ChildText(x, "color");
            if (color != null) style.Color = Color32.Parse(color);
            string colorMode = ChildText(x, "colorMode");
            if (colorMode != null) style.ColorMode = colorMode.Trim() == "random" ? ColorMode.Random : ColorMode.Normal;
            return style;
        }
    }
}
