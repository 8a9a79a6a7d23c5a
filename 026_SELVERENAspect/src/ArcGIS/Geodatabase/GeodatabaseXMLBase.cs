/*
 * Model elements of the schema namespace named in each XmlType attribute as classes that
 * System.Xml.Serialization.XmlSerializer reads and writes. Each abstract base lists its subclasses
 * with XmlInclude, so a member typed as the base can hold any of them and is written with an
 * xsi:type attribute naming the real class. The lists chain, so Curve reaches PolygonN through
 * Polycurve and Polygon. Order values fix the sequence of child elements, and each XmlIgnore bool
 * ending in Specified tells the serializer whether the matching value-type element is present.
 * DataElement nests through Children into a tree.
 */
namespace SELVEREN.Aspect.ArcGIS.Geodatabase {
    using System.Xml.Serialization;

    // The base types of the geodatabase XML classes beside this file: data elements and the
    // abstract geometries the concrete N (normalized) and B (binary) forms derive from.

    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.1")]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(DEDataset))]
    public abstract class DataElement {

        /// <summary>
        /// Form Unqualified writes this element with no namespace even though its type belongs to
        /// the schema namespace, so a CatalogPath element that carries that namespace would not
        /// bind to this property.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=0)]
        public string CatalogPath { get; set; }

        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=1)]
        public string Name { get; set; }

        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=2)]
        public bool ChildrenExpanded { get; set; }

        /// <summary>
        /// XmlSerializer writes ChildrenExpanded only when this is true, and sets it to true when
        /// it reads the element, so false here marks an absent element rather than a stored false;
        /// setting ChildrenExpanded alone does not emit it.
        /// </summary>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool ChildrenExpandedSpecified { get; set; }

        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=3)]
        public bool FullPropsRetrieved { get; set; }

        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool FullPropsRetrievedSpecified { get; set; }

        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=4)]
        public bool MetadataRetrieved { get; set; }

        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool MetadataRetrievedSpecified { get; set; }

        /// <summary>
        /// IsNullable=true writes a null Metadata as an element marked xsi:nil instead of leaving
        /// it out.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable=true, Order=5)]
        public XmlPropertySet Metadata { get; set; }

        /// <summary>
        /// Each item is written as a DataElement element whose xsi:type names its class, which must
        /// be reachable through the XmlInclude chain (DEDataset, then DETable or DEGeoDataset).
        /// With IsNullable=false, no nil element is written for a null entry. The children of a
        /// child nest the same way.
        /// </summary>
        [System.Xml.Serialization.XmlArrayAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=6)]
        [System.Xml.Serialization.XmlArrayItemAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable=false)]
        public DataElement[] Children { get; set; }
    }

    /// <summary>
    /// Being abstract, DEDataset is only written through a subclass; its Order values start again
    /// at 0 because they rank only the members declared in this class.
    /// </summary>
    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.1")]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(DETable))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(DEGeoDataset))]
    public abstract class DEDataset : DataElement {

        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=0)]
        public esriDatasetType DatasetType { get; set; }

        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=1)]
        public int DSID { get; set; }

        /// <summary>
        /// Unless DSIDSpecified is true, the serializer leaves DSID out, even when DSID holds a
        /// nonzero value.
        /// </summary>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool DSIDSpecified { get; set; }

        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=2)]
        public bool Versioned { get; set; }

        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool VersionedSpecified { get; set; }

        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=3)]
        public bool CanVersion { get; set; }

        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool CanVersionSpecified { get; set; }

        /// <summary>
        /// As a reference type, ConfigurationKeyword needs no Specified flag: a null keyword is
        /// simply left out.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=4)]
        public string ConfigurationKeyword { get; set; }
    }

    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.1")]
    public class Index {

        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=0)]
        public string Name { get; set; }

        /// <summary>
        /// IsUnique and IsAscending have no Specified partner, so both are always written, as false
        /// when unset, and stay false when absent from the input.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=1)]
        public bool IsUnique { get; set; }

        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=2)]
        public bool IsAscending { get; set; }

        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=3)]
        public Fields Fields { get; set; }
    }

    /// <summary>
    /// XmlSerializer can write a Point-typed member only as one of its included classes, PointN or
    /// PointB, and when reading it needs the xsi:type attribute to choose one, since Point itself
    /// cannot be created.
    /// </summary>
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.1")]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(PointN))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(PointB))]
    public abstract class Point : Geometry {
    }

    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.1")]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(EnvelopeN))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(EnvelopeB))]
    public abstract class Envelope : Geometry {
    }

    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.1")]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(MultipointN))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(MultipointB))]
    public abstract class Multipoint : Geometry {
    }

    /// <summary>
    /// Curve includes Path, Polycurve and Segment, and the includes nest, so a Curve-typed member
    /// also accepts Ring through Path.
    /// </summary>
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.1")]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(Path))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(Polycurve))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(Segment))]
    public abstract class Curve : Geometry {
    }

    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.1")]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(Polyline))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(Polygon))]
    public abstract class Polycurve : Curve {
    }

    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.1")]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(PolygonN))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(PolygonB))]
    public abstract class Polygon : Polycurve {
    }

    /// <summary>
    /// A connected sequence of points or of segments; a closed one is a <see cref="Ring"/>.
    /// </summary>
    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.1")]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(Ring))]
    public class Path : Curve {

        /// <summary>
        /// Each item is a Point element whose xsi:type attribute names PointN or PointB; by Order
        /// this array comes before SegmentArray.
        /// </summary>
        [System.Xml.Serialization.XmlArrayAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=0)]
        [System.Xml.Serialization.XmlArrayItemAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable=false)]
        public Point[] PointArray { get; set; }

        /// <summary>
        /// Nothing here makes PointArray and SegmentArray exclusive; either one left null is
        /// omitted from the output.
        /// </summary>
        [System.Xml.Serialization.XmlArrayAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=1)]
        [System.Xml.Serialization.XmlArrayItemAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable=false)]
        public Segment[] SegmentArray { get; set; }
    }

    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.1")]
    public class PolygonN : Polygon {

        /// <summary>
        /// HasID, HasZ and HasM have no Specified partners, so all three are always written, and
        /// they read as false when absent.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=0)]
        public bool HasID { get; set; }

        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=1)]
        public bool HasZ { get; set; }

        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=2)]
        public bool HasM { get; set; }

        /// <summary>
        /// Extent is typed as the abstract Envelope, so it is written with an xsi:type naming
        /// EnvelopeN or EnvelopeB.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=3)]
        public Envelope Extent { get; set; }

        /// <summary>
        /// Each item is an element named Ring; an instance of Ring itself needs no xsi:type because
        /// it matches the declared item type.
        /// </summary>
        [System.Xml.Serialization.XmlArrayAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=4)]
        [System.Xml.Serialization.XmlArrayItemAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable=false)]
        public Ring[] RingArray { get; set; }

        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=5)]
        public SpatialReference SpatialReference { get; set; }
    }

    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.1")]
    public class MultipointN : Multipoint {

        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=0)]
        public bool HasID { get; set; }

        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=1)]
        public bool HasZ { get; set; }

        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=2)]
        public bool HasM { get; set; }

        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=3)]
        public Envelope Extent { get; set; }

        /// <summary>
        /// MultipointN follows the same layout as PolygonN, with a Point array at Order 4 in place
        /// of the rings.
        /// </summary>
        [System.Xml.Serialization.XmlArrayAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=4)]
        [System.Xml.Serialization.XmlArrayItemAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable=false)]
        public Point[] PointArray { get; set; }

        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=5)]
        public SpatialReference SpatialReference { get; set; }
    }

    /// <summary>
    /// Triangles that share the first point, as <see cref="TriangleStrip"/> holds triangles that
    /// share an edge.
    /// </summary>
    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.1")]
    public class TriangleFan : Geometry {

        /// <summary>
        /// PointArray is the only member declared here; its items take the same Point element and
        /// xsi:type form as Path.PointArray, and null entries get no nil element.
        /// </summary>
        [System.Xml.Serialization.XmlArrayAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=0)]
        [System.Xml.Serialization.XmlArrayItemAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable=false)]
        public Point[] PointArray { get; set; }
    }
}
