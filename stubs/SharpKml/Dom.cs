// Stand-in for SharpKml (namespaces SharpKml.Dom, SharpKml.Dom.Atom, SharpKml.Dom.Styles): the KML
// document classes 004 builds and reads: containers, placemarks, geometries, styles and extended data.
using System;
using System.Collections.Generic;
using System.Linq;
using SharpKml.Base;
using SharpKml.Dom.Atom;

namespace SharpKml.Dom
{
    /// <summary>A KML object: an element that may carry an id.</summary>
    public abstract class KmlObject : Element
    {
        public string Id { get; set; }
    }

    /// <summary>The kml root; Hint is the root's hint attribute.</summary>
    public class Kml : Element
    {
        public string Hint { get; set; }

        public Feature Feature { get; set; }
    }

    public class Description : Element
    {
        public string Text { get; set; }
    }

    public abstract class Feature : KmlObject
    {
        private readonly List<StyleSelector> _styles = new List<StyleSelector>();

        public string Name { get; set; }

        public bool? Visibility { get; set; }

        public Author AtomAuthor { get; set; }

        public string Address { get; set; }

        public Description Description { get; set; }

        public Uri StyleUrl { get; set; }

        public IEnumerable<StyleSelector> Styles => _styles;

        public ExtendedData ExtendedData { get; set; }

        public void AddStyle(StyleSelector style) => _styles.Add(style);
    }

    public abstract class Container : Feature
    {
        private readonly List<Feature> _features = new List<Feature>();

        public IEnumerable<Feature> Features => _features;

        /// <summary>
        /// AddFeature only appends to a list, as do AddStyle, AddGeometry and AddInnerBoundary.
        /// Nothing links the child back to its container, and one element can be added under
        /// several parents. SharpKml sets the child's Parent and refuses an element that already
        /// has one.
        /// </summary>
        public void AddFeature(Feature feature) => _features.Add(feature);

        /// <summary>The child feature with this id, or null.</summary>
        public Feature FindFeature(string id) => _features.FirstOrDefault(f => f.Id == id);
    }

    public class Document : Container
    {
    }

    public class Folder : Container
    {
    }

    public class Placemark : Feature
    {
        public Geometry Geometry { get; set; }
    }

    public class ExtendedData : Element
    {
        private readonly List<Data> _data = new List<Data>();

        public IEnumerable<Data> Data => _data;

        public void AddData(Data data) => _data.Add(data);
    }

    public class Data : KmlObject
    {
        public string Name { get; set; }

        public string DisplayName { get; set; }

        public string Value { get; set; }
    }

    public abstract class Geometry : KmlObject
    {
    }

    /// <summary>The positions of a line, ring or point.</summary>
    public class CoordinateCollection : Element, ICollection<Vector>
    {
        private readonly List<Vector> _vectors = new List<Vector>();

        public int Count => _vectors.Count;

        public bool IsReadOnly => false;

        public void Add(Vector item) => _vectors.Add(item);

        public void Clear() => _vectors.Clear();

        public bool Contains(Vector item) => _vectors.Contains(item);

        public void CopyTo(Vector[] array, int arrayIndex) => _vectors.CopyTo(array, arrayIndex);

        public bool Remove(Vector item) => _vectors.Remove(item);

        public IEnumerator<Vector> GetEnumerator() => _vectors.GetEnumerator();

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class Point : Geometry
    {
        public Vector Coordinate { get; set; }
    }

    public class LineString : Geometry
    {
        public CoordinateCollection Coordinates { get; set; }
    }

    public class LinearRing : Geometry
    {
        public CoordinateCollection Coordinates { get; set; }
    }

    public class OuterBoundary : Element
    {
        public LinearRing LinearRing { get; set; }
    }

    public class InnerBoundary : Element
    {
        public LinearRing LinearRing { get; set; }
    }

    public class Polygon : Geometry
    {
        private readonly List<InnerBoundary> _innerBoundaries = new List<InnerBoundary>();

        public OuterBoundary OuterBoundary { get; set; }

        public IEnumerable<InnerBoundary> InnerBoundary => _innerBoundaries;

        public void AddInnerBoundary(InnerBoundary boundary) => _innerBoundaries.Add(boundary);
    }

    public class MultipleGeometry : Geometry
    {
        private readonly List<Geometry> _geometries = new List<Geometry>();

        public IEnumerable<Geometry> Geometry => _geometries;

        public void AddGeometry(Geometry geometry) => _geometries.Add(geometry);
    }

    public abstract class StyleSelector : KmlObject
    {
    }

    public class Style : StyleSelector
    {
        public Styles.IconStyle Icon { get; set; }

        public Styles.LabelStyle Label { get; set; }

        public Styles.LineStyle Line { get; set; }

        public Styles.PolygonStyle Polygon { get; set; }
    }
}

namespace SharpKml.Dom.Styles
{
    public enum ColorMode
    {
        Normal,
        Random
    }

    public abstract class ColorStyle : KmlObject
    {
        public Color32? Color { get; set; }

        public ColorMode? ColorMode { get; set; }
    }

    public class IconStyle : ColorStyle
    {
        public double? Scale { get; set; }

        public IconLink Icon { get; set; }

        /// <summary>The icon's image reference.</summary>
        public class IconLink : Element
        {
            public IconLink(Uri href) => Href = href;

            public Uri Href { get; set; }
        }
    }

    public class LabelStyle : ColorStyle
    {
    }

    public class LineStyle : ColorStyle
    {
        public double? Width { get; set; }
    }

    public class PolygonStyle : ColorStyle
    {
        public bool? Fill { get; set; }

        public bool? Outline { get; set; }
    }
}

namespace SharpKml.Dom.Atom
{
    /// <summary>atom:author.</summary>
    public class Author : Element
    {
        public string Name { get; set; }
    }
}
