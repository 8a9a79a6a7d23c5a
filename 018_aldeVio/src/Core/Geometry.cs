/*
 * Models geometries whose vertices carry x/y plus optional Z, M and ID, with the set of attributes
 * held in a sorted vertex description. Points, envelopes and segments keep their values in fields;
 * multipoints and multipaths keep one double stream per attribute in MultiVertexGeometryImpl,
 * which creates a stream lazily, at full length and filled with the default, only for attributes
 * the owner's description declares. Declaring an attribute goes through the description first and
 * the storage second, and every vertex append extends all streams. MultiPathImpl adds path
 * boundaries and closed flags over those vertices, walked by a segment iterator. Cloning pairs
 * CreateInstance with CopyTo.
 */
using System;
using System.Collections.Generic;

namespace aldeVio
{
    /// <summary>
    /// Which attributes each vertex carries besides its x/y position.
    /// </summary>
    public class VertexDescription
    {
        public enum Semantics
        {
            POSITION = 0,
            Z = 1,
            M = 2,
            ID = 3
        }

        /// <summary>
        /// Add keeps this sorted and free of duplicates, so the order is always POSITION, Z, M, ID
        /// for whichever are present; AddVertex and GetPoint walk it in this order. POSITION is
        /// present from construction.
        /// </summary>
        internal List<Semantics> m_semantics = new List<Semantics> { Semantics.POSITION };

        internal int m_attributeCount
        {
            get { return m_semantics.Count; }
        }

        public int GetAttributeCount()
        {
            return m_semantics.Count;
        }

        public Semantics GetSemantics(int index)
        {
            return m_semantics[index];
        }

        public bool HasAttribute(Semantics semantics)
        {
            return m_semantics.Contains(semantics);
        }

        /// <summary>
        /// Position takes two values per vertex, x and y; every other attribute takes one. Streams
        /// are sized as vertex count times this.
        /// </summary>
        public static int GetComponentCount(Semantics semantics)
        {
            return semantics == Semantics.POSITION ? 2 : 1;
        }

        public static double GetDefaultValue(Semantics semantics)
        {
            // Position and ID default to 0, Z and M to NaN; a vertex gets this value when it lacks
            // the attribute.
            return semantics == Semantics.ID ? 0 : (semantics == Semantics.POSITION ? 0 : double.NaN);
        }

        /// <summary>
        /// The copy owns a separate list, so declaring an attribute on one geometry never reaches
        /// another built from the same description.
        /// </summary>
        internal VertexDescription Copy()
        {
            VertexDescription d = new VertexDescription();
            d.m_semantics = new List<Semantics>(m_semantics);
            return d;
        }

        internal void Add(Semantics semantics)
        {
            if (!m_semantics.Contains(semantics))
            {
                m_semantics.Add(semantics);
                // Sorting after each add restores enum order, so adding M and then Z yields
                // POSITION, Z, M.
                m_semantics.Sort();
            }
        }

        internal void Remove(Semantics semantics)
        {
            // POSITION can never be removed; removing an absent attribute does nothing.
            if (semantics != Semantics.POSITION)
                m_semantics.Remove(semantics);
        }
    }

    public abstract class AttributeStreamBase
    {
        public abstract int Size();

        public abstract void Resize(int newSize, double defaultValue);

        public static AttributeStreamBase CreateDoubleStream(int size, double defaultValue)
        {
            // Built empty and then resized, so every slot takes the given default rather than
            // zero.
            AttributeStreamOfDbl s = new AttributeStreamOfDbl(0);
            s.Resize(size, defaultValue);
            return s;
        }

        public static AttributeStreamBase CreateDoubleStream(int size)
        {
            // This overload fills with zeros.
            return new AttributeStreamOfDbl(size);
        }
    }

    /// <summary>
    /// A growable array of doubles; positions are stored as x, y pairs.
    /// </summary>
    public class AttributeStreamOfDbl : AttributeStreamBase
    {
        internal List<double> m_values;

        public AttributeStreamOfDbl(int size)
        {
            m_values = new List<double>(new double[size]);
        }

        public AttributeStreamOfDbl(int size, double defaultValue)
        {
            m_values = new List<double>(size);
            for (int i = 0; i < size; i++)
                m_values.Add(defaultValue);
        }

        public override int Size()
        {
            return m_values.Count;
        }

        public double Read(int index)
        {
            return m_values[index];
        }

        /// <summary>
        /// index counts values, not vertices: vertex k's position is read with index 2k, giving x
        /// at 2k and y at 2k + 1.
        /// </summary>
        public void Read(int index, ref Point2D pt)
        {
            pt.x = m_values[index];
            pt.y = m_values[index + 1];
        }

        public void Write(int index, double value)
        {
            m_values[index] = value;
        }

        public void Write(int index, Point2D pt)
        {
            m_values[index] = pt.x;
            m_values[index + 1] = pt.y;
        }

        public double Get(int index)
        {
            return m_values[index];
        }

        public void Set(int index, double value)
        {
            m_values[index] = value;
        }

        public void Add(double value)
        {
            m_values.Add(value);
        }

        public override void Resize(int newSize, double defaultValue)
        {
            // Shrinking drops values from the end and keeps the leading ones; growth pads with
            // defaultValue. Example: [1, 2, 3] resized to 5 with NaN gives [1, 2, 3, NaN, NaN].
            while (m_values.Count > newSize)
                m_values.RemoveAt(m_values.Count - 1);
            while (m_values.Count < newSize)
                m_values.Add(defaultValue);
        }

        public void Resize(int newSize)
        {
            // Pads with 0, whereas streams created for Z or M by GetAttributeStreamRef pad with
            // NaN.
            Resize(newSize, 0);
        }

        internal AttributeStreamOfDbl Copy()
        {
            AttributeStreamOfDbl s = new AttributeStreamOfDbl(0);
            // A new list, so writes to the copy leave this stream unchanged.
            s.m_values = new List<double>(m_values);
            return s;
        }
    }

    /// <summary>
    /// Base of all geometries. The type values carry bits: 0x20 any geometry, 0x100 segment,
    /// 0x200 multi-vertex, 0x400 multi-path.
    /// </summary>
    public abstract class Geometry : CloneableObject
    {
        /// <summary>
        /// Example bit tests: enumPolygon is 0x20 | 0x200 | 0x400 | 6, so IsMultiVertex and
        /// IsMultiPath both hold for it; enumLine is the only type with 0x100; enumPoint and
        /// enumEnvelope carry none of the three. Each alias shares its value with the matching enum
        /// name, so the two spellings compare equal.
        /// </summary>
        public enum GeometryType
        {
            enumUnknown = 0,
            enumPoint = 0x20 | 1,
            enumLine = 0x20 | 0x100 | 2,
            enumEnvelope = 0x20 | 3,
            enumMultiPoint = 0x20 | 0x200 | 4,
            enumPolyline = 0x20 | 0x200 | 0x400 | 5,
            enumPolygon = 0x20 | 0x200 | 0x400 | 6,
            Unknown = enumUnknown,
            Point = enumPoint,
            Line = enumLine,
            Envelope = enumEnvelope,
            Multipoint = enumMultiPoint,
            Polyline = enumPolyline,
            Polygon = enumPolygon
        }

        /// <summary>
        /// Every geometry starts with a POSITION-only description; constructors that take one
        /// replace it with a copy.
        /// </summary>
        internal VertexDescription m_description = new VertexDescription();

        public abstract GeometryType GetGeometryType();

        /// <summary>0 for points, 1 for lines, 2 for areas.</summary>
        public abstract int GetDimension();

        public abstract bool IsEmpty();

        public abstract void SetEmpty();

        public abstract void QueryEnvelope(ref Envelope2D env);

        public abstract void ApplyTransformation(Transformation2D transform);

        public abstract Geometry CreateInstance();

        public abstract void CopyTo(Geometry dst);

        /// <summary>
        /// By default the loose envelope is the exact envelope.
        /// </summary>
        public virtual void QueryLooseEnvelope(ref Envelope2D env)
        {
            QueryEnvelope(ref env);
        }

        public virtual void QueryEnvelope(Envelope env)
        {
            Envelope2D e = new Envelope2D();
            QueryEnvelope(ref e);
            // Only the 2D part of env is replaced; any Z or M intervals it holds stay.
            env.SetEnvelope(e);
        }

        public override object Clone()
        {
            // Clone relies on each subclass: CreateInstance makes a blank object of the same kind
            // and CopyTo fills it, so the two are overridden together.
            Geometry g = CreateInstance();
            CopyTo(g);
            return g;
        }

        public Geometry Copy()
        {
            return (Geometry)Clone();
        }

        public VertexDescription GetDescription()
        {
            return m_description;
        }

        public bool HasAttribute(VertexDescription.Semantics semantics)
        {
            return m_description.HasAttribute(semantics);
        }

        public virtual void AddAttribute(VertexDescription.Semantics semantics)
        {
            m_description.Add(semantics);
        }

        public virtual void DropAttribute(VertexDescription.Semantics semantics)
        {
            m_description.Remove(semantics);
        }

        public virtual void DropAllAttributes()
        {
            // A fresh POSITION-only description; multi-vertex geometries also drop their extra
            // streams in their override.
            m_description = new VertexDescription();
        }

        public virtual object _GetImpl()
        {
            return this;
        }

        public virtual bool HasNonLinearSegments()
        {
            return false;
        }

        public virtual double CalculateArea2D()
        {
            return 0;
        }

        public virtual double CalculateLength2D()
        {
            return 0;
        }

        public static bool IsMultiVertex(GeometryType type)
        {
            return ((int)type & 0x200) != 0;
        }

        public static bool IsMultiPath(GeometryType type)
        {
            return ((int)type & 0x400) != 0;
        }

        public static bool IsSegment(GeometryType type)
        {
            return ((int)type & 0x100) != 0;
        }
    }

    public class Point : Geometry
    {
        /// <summary>
        /// NaN in x marks the point empty; Z and M stay NaN, their default, until set.
        /// </summary>
        internal double m_x = double.NaN, m_y = double.NaN, m_z = double.NaN, m_m = double.NaN;
        /// <summary>
        /// The ID value, read and written through the ID branch of the attribute accessors.
        /// </summary>
        internal int m_id;

        public Point()
        {
        }

        public Point(double x, double y)
        {
            m_x = x;
            m_y = y;
        }

        /// <summary>
        /// Z is declared here, whereas the x/y constructor leaves the description POSITION-only.
        /// </summary>
        public Point(double x, double y, double z)
        {
            m_x = x;
            m_y = y;
            m_z = z;
            AddAttribute(VertexDescription.Semantics.Z);
        }

        /// <summary>
        /// Takes the attributes from the description but no coordinates, so the point starts empty.
        /// </summary>
        public Point(VertexDescription description)
        {
            m_description = description.Copy();
        }

        public Point(Point2D pt)
        {
            m_x = pt.x;
            m_y = pt.y;
        }

        public override GeometryType GetGeometryType()
        {
            return GeometryType.enumPoint;
        }

        public override int GetDimension()
        {
            return 0;
        }

        public override bool IsEmpty()
        {
            // Only x is tested: a point with x set and y NaN counts as non-empty.
            return double.IsNaN(m_x);
        }

        public override void SetEmpty()
        {
            m_x = m_y = m_z = m_m = double.NaN;
        }

        public double GetX()
        {
            return m_x;
        }

        public double GetY()
        {
            return m_y;
        }

        public double GetZ()
        {
            return m_z;
        }

        public double GetM()
        {
            return m_m;
        }

        public void SetX(double x)
        {
            m_x = x;
        }

        public void SetY(double y)
        {
            m_y = y;
        }

        public void SetZ(double z)
        {
            // Setting Z or M declares the attribute, so adding this point to a multipoint or
            // multipath carries the value over instead of the default.
            AddAttribute(VertexDescription.Semantics.Z);
            m_z = z;
        }

        public void SetM(double m)
        {
            AddAttribute(VertexDescription.Semantics.M);
            m_m = m;
        }

        public Point2D GetXY()
        {
            return new Point2D(m_x, m_y);
        }

        public void SetXY(double x, double y)
        {
            m_x = x;
            m_y = y;
        }

        public void SetXY(Point2D pt)
        {
            SetXY(pt.x, pt.y);
        }

        public Point3D GetXYZ()
        {
            return new Point3D(m_x, m_y, m_z);
        }

        public void SetXYZ(Point3D pt)
        {
            SetXY(pt.x, pt.y);
            SetZ(pt.z);
        }

        public double GetAttributeAsDbl(VertexDescription.Semantics semantics, int ordinate)
        {
            switch (semantics)
            {
                case VertexDescription.Semantics.POSITION:
                    // Any ordinate other than 0 reads y, and any semantics other than POSITION, Z
                    // or M reads the ID.
                    return ordinate == 0 ? m_x : m_y;
                case VertexDescription.Semantics.Z:
                    return m_z;
                case VertexDescription.Semantics.M:
                    return m_m;
                default:
                    return m_id;
            }
        }

        public void SetAttribute(VertexDescription.Semantics semantics, int ordinate, double value)
        {
            // Declares the attribute first, so writing M makes HasAttribute(M) true.
            AddAttribute(semantics);
            switch (semantics)
            {
                case VertexDescription.Semantics.POSITION:
                    if (ordinate == 0) m_x = value; else m_y = value;
                    break;
                case VertexDescription.Semantics.Z:
                    m_z = value;
                    break;
                case VertexDescription.Semantics.M:
                    m_m = value;
                    break;
                default:
                    // The ID is stored as an int; 2.7 becomes 2.
                    m_id = (int)value;
                    break;
            }
        }

        public override void QueryEnvelope(ref Envelope2D env)
        {
            if (IsEmpty())
            {
                env.SetEmpty();
                return;
            }
            // A non-empty point's envelope has zero width and height.
            env.SetCoords(m_x, m_y, m_x, m_y);
        }

        public override void ApplyTransformation(Transformation2D transform)
        {
            if (IsEmpty())
                return;
            // Only x and y are transformed; Z and M stay as they were.
            SetXY(transform.Transform(GetXY()));
        }

        public override Geometry CreateInstance()
        {
            // The constructor copies m_description; coordinates start as NaN and CopyTo fills them
            // during Clone.
            return new Point(m_description);
        }

        public override void CopyTo(Geometry dst)
        {
            Point p = (Point)dst;
            // The description is copied as a new object along with every coordinate and the ID, so
            // the two points change independently.
            p.m_description = m_description.Copy();
            p.m_x = m_x;
            p.m_y = m_y;
            p.m_z = m_z;
            p.m_m = m_m;
            p.m_id = m_id;
        }
    }

    public class Envelope : Geometry
    {
        /// <summary>
        /// The x/y extent; m_z and m_m hold the Z and M intervals set through SetInterval.
        /// </summary>
        internal Envelope2D m_env;
        internal Envelope1D m_z, m_m;

        public Envelope()
        {
            // All three intervals start empty.
            m_env.SetEmpty();
            m_z.SetEmpty();
            m_m.SetEmpty();
        }

        public Envelope(double xmin, double ymin, double xmax, double ymax)
            : this()
        {
            SetCoords(xmin, ymin, xmax, ymax);
        }

        public Envelope(Envelope2D env)
            : this()
        {
            // Stored as given, without the checks and Envelope1D.Normalize calls that SetCoords
            // applies.
            m_env = env;
        }

        public override GeometryType GetGeometryType()
        {
            return GeometryType.enumEnvelope;
        }

        public override int GetDimension()
        {
            return 2;
        }

        public override bool IsEmpty()
        {
            return m_env.IsEmpty();
        }

        public override void SetEmpty()
        {
            // Only the x/y extent is cleared; Z and M intervals stay.
            m_env.SetEmpty();
        }

        public void SetCoords(double xmin, double ymin, double xmax, double ymax)
        {
            m_env.SetCoords(xmin, ymin, xmax, ymax);
            // The envelope stays empty when m_env reports empty or any of ymin, xmax, ymax is NaN;
            // otherwise each axis passes through Envelope1D.Normalize before being stored.
            if (!m_env.IsEmpty() && !double.IsNaN(ymin) && !double.IsNaN(xmax) && !double.IsNaN(ymax))
            {
                Envelope1D x = new Envelope1D(xmin, xmax), y = new Envelope1D(ymin, ymax);
                x.Normalize();
                y.Normalize();
                m_env.SetCoords(x.vmin, y.vmin, x.vmax, y.vmax);
            }
            else
                m_env.SetEmpty();
        }

        public void SetEnvelope(Envelope2D env)
        {
            m_env = env;
        }

        public double GetXMin() { return m_env.xmin; }
        public double GetYMin() { return m_env.ymin; }
        public double GetXMax() { return m_env.xmax; }
        public double GetYMax() { return m_env.ymax; }

        public void SetInterval(VertexDescription.Semantics semantics, int ordinate, double vmin, double vmax)
        {
            SetInterval(semantics, ordinate, new Envelope1D(vmin, vmax));
        }

        public void SetInterval(VertexDescription.Semantics semantics, int ordinate, Envelope1D interval)
        {
            // The attribute is declared even for POSITION, and the interval is stored as given. Z
            // and M ignore ordinate; for POSITION, 0 selects x and any other value y.
            AddAttribute(semantics);
            if (semantics == VertexDescription.Semantics.Z)
                m_z = interval;
            else if (semantics == VertexDescription.Semantics.M)
                m_m = interval;
            else if (ordinate == 0)
            {
                m_env.xmin = interval.vmin;
                m_env.xmax = interval.vmax;
            }
            else
            {
                m_env.ymin = interval.vmin;
                m_env.ymax = interval.vmax;
            }
        }

        public Envelope1D QueryInterval(VertexDescription.Semantics semantics, int ordinate)
        {
            if (semantics == VertexDescription.Semantics.Z)
                return m_z;
            if (semantics == VertexDescription.Semantics.M)
                return m_m;
            // Position intervals are built from the current extent; ordinate 0 gives x, anything
            // else y.
            return ordinate == 0 ? new Envelope1D(m_env.xmin, m_env.xmax) : new Envelope1D(m_env.ymin, m_env.ymax);
        }

        public override void QueryEnvelope(ref Envelope2D env)
        {
            env = m_env;
        }

        public Envelope2D GetEnvelope2D()
        {
            return m_env;
        }

        public override double CalculateArea2D()
        {
            // Example: from (0, 0) to (2, 3) the area is 6 and the length, the perimeter, is 10.
            return IsEmpty() ? 0 : m_env.GetWidth() * m_env.GetHeight();
        }

        public override double CalculateLength2D()
        {
            return IsEmpty() ? 0 : 2 * (m_env.GetWidth() + m_env.GetHeight());
        }

        public override void ApplyTransformation(Transformation2D transform)
        {
            if (IsEmpty())
                return;
            // All four corners are transformed and the result is their bounding box, so under a
            // rotation the envelope grows to enclose the rotated rectangle. Z and M intervals are
            // untouched.
            Envelope2D e = new Envelope2D();
            e.SetEmpty();
            e.Merge(transform.Transform(new Point2D(m_env.xmin, m_env.ymin)));
            e.Merge(transform.Transform(new Point2D(m_env.xmax, m_env.ymax)));
            e.Merge(transform.Transform(new Point2D(m_env.xmin, m_env.ymax)));
            e.Merge(transform.Transform(new Point2D(m_env.xmax, m_env.ymin)));
            m_env = e;
        }

        public override Geometry CreateInstance()
        {
            // An empty envelope carrying a copy of this description; CopyTo adds the extents.
            Envelope e = new Envelope();
            e.m_description = m_description.Copy();
            return e;
        }

        public override void CopyTo(Geometry dst)
        {
            Envelope e = (Envelope)dst;
            // Copies the description as a new object together with the x/y extent and both
            // attribute intervals.
            e.m_description = m_description.Copy();
            e.m_env = m_env;
            e.m_z = m_z;
            e.m_m = m_m;
        }
    }

    /// <summary>
    /// A straight segment between two points.
    /// </summary>
    public abstract class Segment : Geometry
    {
        /// <summary>
        /// NaN endpoints mark an empty segment; a segment holds no Z or M values.
        /// </summary>
        internal double m_xStart = double.NaN, m_yStart = double.NaN, m_xEnd = double.NaN, m_yEnd = double.NaN;

        /// <summary>
        /// Each read builds a new Point2D; each write splits it into the two stored doubles.
        /// </summary>
        internal Point2D m_start
        {
            get { return new Point2D(m_xStart, m_yStart); }
            set { m_xStart = value.x; m_yStart = value.y; }
        }

        internal Point2D m_end
        {
            get { return new Point2D(m_xEnd, m_yEnd); }
            set { m_xEnd = value.x; m_yEnd = value.y; }
        }

        public Point2D GetStartXY() { return m_start; }
        public Point2D GetEndXY() { return m_end; }
        public double GetStartX() { return m_xStart; }
        public double GetStartY() { return m_yStart; }
        public double GetEndX() { return m_xEnd; }
        public double GetEndY() { return m_yEnd; }

        public void SetStartXY(Point2D pt) { m_start = pt; }
        public void SetEndXY(Point2D pt) { m_end = pt; }

        /// <summary>
        /// The point at parameter t along the segment, 0 at the start and 1 at the end.
        /// </summary>
        public void QueryCoord(double t, Point dst)
        {
            // Linear interpolation: from (0, 0) to (4, 2), t = 0.5 gives (2, 1). t is not clamped,
            // so values outside 0..1 land beyond the ends.
            dst.SetXY(m_xStart + (m_xEnd - m_xStart) * t, m_yStart + (m_yEnd - m_yStart) * t);
        }

        public void QueryStart(Point dst)
        {
            dst.SetXY(m_start);
        }

        public void QueryEnd(Point dst)
        {
            dst.SetXY(m_end);
        }

        public override int GetDimension()
        {
            return 1;
        }

        public override bool IsEmpty()
        {
            // Emptiness is judged by the start point alone.
            return m_start.IsNaN();
        }

        public override void SetEmpty()
        {
            m_start = new Point2D(double.NaN, double.NaN);
            m_end = m_start;
        }

        public override double CalculateLength2D()
        {
            return Point2D.Distance(m_start, m_end);
        }

        public override void QueryEnvelope(ref Envelope2D env)
        {
            env.SetEmpty();
            // Merging both ends into an emptied envelope gives their bounding box.
            env.Merge(m_start);
            env.Merge(m_end);
        }

        public override void ApplyTransformation(Transformation2D transform)
        {
            // Only the two endpoints are transformed.
            m_start = transform.Transform(m_start);
            m_end = transform.Transform(m_end);
        }

        public override void CopyTo(Geometry dst)
        {
            Segment s = (Segment)dst;
            // Copies only the description and the endpoints.
            s.m_description = m_description.Copy();
            s.m_start = m_start;
            s.m_end = m_end;
        }
    }

    public class Line : Segment
    {
        public Line()
        {
        }

        public Line(double x1, double y1, double x2, double y2)
        {
            m_start = new Point2D(x1, y1);
            m_end = new Point2D(x2, y2);
        }

        public override GeometryType GetGeometryType()
        {
            return GeometryType.enumLine;
        }

        public override Geometry CreateInstance()
        {
            // Returns a bare Line; CopyTo supplies the description and endpoints during Clone.
            return new Line();
        }
    }

    /// <summary>
    /// Vertex storage shared by multipoints and multipaths: one attribute stream per semantics.
    /// </summary>
    public class MultiVertexGeometryImpl
    {
        public enum DirtyFlags
        {
            DirtyCoordinates = 1,
            DirtyAll = 0xFFFF
        }

        /// <summary>
        /// The geometry whose description decides which streams may exist.
        /// </summary>
        internal Geometry m_owner;
        /// <summary>
        /// Vertex count; each stream holds this many entries times its component count.
        /// </summary>
        internal int m_pointCount;
        /// <summary>
        /// POSITION is added by the constructor and kept by DropAllAttributes; other streams appear
        /// on first request.
        /// </summary>
        internal Dictionary<VertexDescription.Semantics, AttributeStreamOfDbl> m_streams = new Dictionary<VertexDescription.Semantics, AttributeStreamOfDbl>();
        /// <summary>
        /// Cleared by NotifyModified on every vertex change; QueryEnvelope below recomputes from
        /// positions rather than reading it.
        /// </summary>
        internal Envelope m_envelope;

        internal MultiVertexGeometryImpl(Geometry owner)
        {
            m_owner = owner;
            m_streams[VertexDescription.Semantics.POSITION] = new AttributeStreamOfDbl(0);
        }

        /// <summary>
        /// Always present, since the constructor adds it and DropAllAttributes keeps it.
        /// </summary>
        internal AttributeStreamOfDbl Position
        {
            get { return m_streams[VertexDescription.Semantics.POSITION]; }
        }

        public VertexDescription GetDescription()
        {
            return m_owner.m_description;
        }

        public int GetPointCount()
        {
            return m_pointCount;
        }

        public AttributeStreamBase GetAttributeStreamRef(VertexDescription.Semantics semantics)
        {
            AttributeStreamOfDbl s;
            if (!m_streams.TryGetValue(semantics, out s))
            {
                // An attribute the owner has not declared has no stream, and callers get null.
                if (!m_owner.HasAttribute(semantics))
                    return null;
                // Created at full length with the attribute's default so streams stay aligned with
                // the vertices. Example: declaring Z on a 3-vertex geometry creates [NaN, NaN,
                // NaN], and the next vertex appends a fourth value.
                s = new AttributeStreamOfDbl(m_pointCount * VertexDescription.GetComponentCount(semantics), VertexDescription.GetDefaultValue(semantics));
                m_streams[semantics] = s;
            }
            return s;
        }

        public void SetAttributeStreamRef(VertexDescription.Semantics semantics, AttributeStreamBase stream)
        {
            // Declares the attribute on the owner first; the caller's stream is then resized in
            // place to the vertex count, trimmed or padded with the default, and used from then
            // on.
            m_owner.AddAttribute(semantics);
            AttributeStreamOfDbl s = (AttributeStreamOfDbl)stream;
            s.Resize(m_pointCount * VertexDescription.GetComponentCount(semantics), VertexDescription.GetDefaultValue(semantics));
            m_streams[semantics] = s;
        }

        public void SetEnvelope(Envelope env)
        {
            m_envelope = env;
        }

        public void NotifyModified(DirtyFlags flags)
        {
            m_envelope = null;
        }

        public void QueryEnvelope(ref Envelope2D env)
        {
            env.SetEmpty();
            AttributeStreamOfDbl p = Position;
            // Positions are interleaved, so vertex i sits at 2i and 2i + 1. With no points the
            // envelope stays empty.
            for (int i = 0; i < m_pointCount; i++)
                env.Merge(p.m_values[2 * i], p.m_values[2 * i + 1]);
        }

        public Point2D GetXY(int index)
        {
            // Out-of-range indices throw index_out_of_bounds rather than the list's own exception.
            if (index < 0 || index >= m_pointCount)
                throw new GeometryException(GeometryException.Reason.index_out_of_bounds);
            return new Point2D(Position.m_values[2 * index], Position.m_values[2 * index + 1]);
        }

        public void SetXY(int index, Point2D pt)
        {
            if (index < 0 || index >= m_pointCount)
                throw new GeometryException(GeometryException.Reason.index_out_of_bounds);
            Position.m_values[2 * index] = pt.x;
            Position.m_values[2 * index + 1] = pt.y;
            // Changing a vertex drops the cached envelope.
            NotifyModified(DirtyFlags.DirtyCoordinates);
        }

        public double GetAttributeAsDbl(VertexDescription.Semantics semantics, int index, int ordinate)
        {
            AttributeStreamOfDbl s = (AttributeStreamOfDbl)GetAttributeStreamRef(semantics);
            // An undeclared attribute reads as its default, so M reads NaN on an x/y-only
            // geometry.
            if (s == null)
                return VertexDescription.GetDefaultValue(semantics);
            // Example: for POSITION, vertex 3 ordinate 1 is entry 7; for M, vertex 3 is entry 3.
            return s.m_values[index * VertexDescription.GetComponentCount(semantics) + ordinate];
        }

        /// <summary>
        /// Appends a vertex; attributes the point lacks get their default.
        /// </summary>
        internal void AddVertex(double x, double y, Point pt)
        {
            // Every declared attribute's stream gets one entry per component, so all streams grow
            // together; a missing stream is created here at the old length before the append.
            foreach (VertexDescription.Semantics sem in m_owner.m_description.m_semantics)
            {
                AttributeStreamOfDbl s = (AttributeStreamOfDbl)GetAttributeStreamRef(sem);
                if (sem == VertexDescription.Semantics.POSITION)
                {
                    s.Add(x);
                    s.Add(y);
                }
                else
                    s.Add(pt != null && pt.HasAttribute(sem) ? pt.GetAttributeAsDbl(sem, 0) : VertexDescription.GetDefaultValue(sem));
            }
            // The count rises only after every stream is appended, so streams created during the
            // loop are sized to the old count.
            m_pointCount++;
            NotifyModified(DirtyFlags.DirtyCoordinates);
        }

        internal void AddAttribute(VertexDescription.Semantics semantics)
        {
            // Runs after the owner's description gains the attribute; before that,
            // GetAttributeStreamRef would return null and create nothing.
            GetAttributeStreamRef(semantics);
        }

        internal void DropAllAttributes()
        {
            // The position stream survives; the owner resets its description separately.
            AttributeStreamOfDbl p = Position;
            m_streams.Clear();
            m_streams[VertexDescription.Semantics.POSITION] = p;
        }

        public void ApplyTransformation(Transformation2D transform)
        {
            // Each vertex goes through SetXY, so only positions change and the cached envelope is
            // cleared.
            for (int i = 0; i < m_pointCount; i++)
                SetXY(i, transform.Transform(GetXY(i)));
        }

        internal void CopyTo(MultiVertexGeometryImpl dst)
        {
            dst.m_pointCount = m_pointCount;
            dst.m_streams.Clear();
            // Each stream is copied into a new list so the two geometries never share vertex data;
            // dst keeps its own owner.
            foreach (KeyValuePair<VertexDescription.Semantics, AttributeStreamOfDbl> kv in m_streams)
                dst.m_streams[kv.Key] = kv.Value.Copy();
            dst.m_envelope = null;
        }
    }

    public class MultiPointImpl : MultiVertexGeometryImpl
    {
        internal MultiPointImpl(Geometry owner)
            : base(owner)
        {
        }
    }

    /// <summary>
    /// Paths over the vertex storage: m_paths holds each path's start index and a final entry
    /// equal to the point count.
    /// </summary>
    public class MultiPathImpl : MultiVertexGeometryImpl
    {
        /// <summary>
        /// Starts as [0]. Trace: StartPath gives [0, 1], LineTo [0, 2], a second StartPath [0, 2,
        /// 3], so path 1 spans vertex 2 only. The list holds one more entry than the path count,
        /// its last equal to the point count.
        /// </summary>
        internal List<int> m_paths = new List<int> { 0 };
        /// <summary>
        /// One flag per path; its length is the path count.
        /// </summary>
        internal List<bool> m_closed = new List<bool>();
        /// <summary>
        /// When true, every path counts as closed whatever its flag says.
        /// </summary>
        internal bool m_bPolygon;

        internal MultiPathImpl(Geometry owner, bool bPolygon)
            : base(owner)
        {
            m_bPolygon = bPolygon;
        }

        /// <summary>
        /// Each StartPath adds one flag, so this equals the number of StartPath calls.
        /// </summary>
        public int GetPathCount()
        {
            return m_closed.Count;
        }

        public int GetPathStart(int pathIndex)
        {
            return m_paths[pathIndex];
        }

        public int GetPathEnd(int pathIndex)
        {
            return m_paths[pathIndex + 1];
        }

        public int GetPathSize(int pathIndex)
        {
            return m_paths[pathIndex + 1] - m_paths[pathIndex];
        }

        public bool IsClosedPath(int pathIndex)
        {
            return m_bPolygon || m_closed[pathIndex];
        }

        internal void StartPath(double x, double y, Point pt)
        {
            m_closed.Add(false);
            // The previous final entry, equal to the point count, becomes this path's start; the
            // appended entry is the new final one and is moved past the vertex added below.
            m_paths.Add(m_pointCount);
            AddVertex(x, y, pt);
            m_paths[m_paths.Count - 1] = m_pointCount;
        }

        internal void LineTo(double x, double y, Point pt)
        {
            // A vertex can only join an existing path.
            if (m_closed.Count == 0)
                throw new GeometryException(GeometryException.Reason.invalid_call);
            AddVertex(x, y, pt);
            m_paths[m_paths.Count - 1] = m_pointCount;
        }

        internal void ClosePath()
        {
            // Only marks the last path; no vertex is added. With no paths it does nothing.
            if (m_closed.Count > 0)
                m_closed[m_closed.Count - 1] = true;
        }

        internal void CopyTo(MultiPathImpl dst)
        {
            // Copies vertex data, path starts and closed flags; dst keeps its own m_bPolygon and
            // m_iterator.
            base.CopyTo(dst);
            dst.m_paths = new List<int>(m_paths);
            dst.m_closed = new List<bool>(m_closed);
        }

        /// <summary>
        /// Walks the segments path by path, including a closing segment for closed paths.
        /// </summary>
        public bool NextPath()
        {
            // Uses the iterator MultiPath.QuerySegmentIterator last stored; before any such call
            // m_iterator is null.
            return m_iterator.NextPath();
        }

        internal SegmentIteratorImpl m_iterator;

        /// <summary>
        /// State of a segment walk over a multipath.
        /// </summary>
        public class SegmentIteratorImpl
        {
            MultiPathImpl m_mp;
            /// <summary>
            /// -1 so the first NextPath moves to path 0.
            /// </summary>
            int m_path = -1;
            int m_seg;
            int m_segCount;
            /// <summary>
            /// One Line reused for every segment: each NextSegment overwrites the one returned
            /// before, so a caller that keeps a segment must copy it.
            /// </summary>
            Line m_line = new Line();

            internal SegmentIteratorImpl(MultiPathImpl mp)
            {
                m_mp = mp;
            }

            public bool NextPath()
            {
                m_path++;
                if (m_path >= m_mp.GetPathCount())
                    return false;
                int n = m_mp.GetPathSize(m_path);
                // Example: a closed 4-vertex path has 4 segments, the last from vertex 3 back to
                // 0; an open one has 3; a path with fewer than 2 vertices has none.
                m_segCount = n < 2 ? 0 : (m_mp.IsClosedPath(m_path) ? n : n - 1);
                // -1 so the first NextSegment returns segment 0.
                m_seg = -1;
                return true;
            }

            public bool HasNextSegment()
            {
                return m_seg + 1 < m_segCount;
            }

            public Segment NextSegment()
            {
                // Call only after HasNextSegment returned true; the index is not checked here.
                m_seg++;
                int start = m_mp.GetPathStart(m_path);
                int n = m_mp.GetPathSize(m_path);
                m_line.m_start = m_mp.GetXY(start + m_seg);
                // The modulo wraps the closing segment's end to the path's first vertex: segment 3
                // of a 4-vertex ring ends at (3 + 1) % 4 = 0.
                m_line.m_end = m_mp.GetXY(start + (m_seg + 1) % n);
                return m_line;
            }

            public bool IsClosingSegment()
            {
                // True only for the last segment of a closed path, the one that runs back to the
                // first vertex.
                return m_mp.IsClosedPath(m_path) && m_seg == m_segCount - 1;
            }

            public bool IsFirstSegmentInPath()
            {
                return m_seg == 0;
            }

            public bool IsLastSegmentInPath()
            {
                return m_seg == m_segCount - 1;
            }

            public int GetStartPointIndex()
            {
                // An index into the whole geometry, not into the path.
                return m_mp.GetPathStart(m_path) + m_seg;
            }

            public int GetPathIndex()
            {
                return m_path;
            }
        }

        public bool HasNextSegment()
        {
            return m_iterator.HasNextSegment();
        }

        public Segment NextSegment()
        {
            return m_iterator.NextSegment();
        }

        public bool IsClosingSegment()
        {
            return m_iterator.IsClosingSegment();
        }

        public bool IsFirstSegmentInPath()
        {
            return m_iterator.IsFirstSegmentInPath();
        }

        public bool IsLastSegmentInPath()
        {
            return m_iterator.IsLastSegmentInPath();
        }
    }

    public abstract class MultiVertexGeometry : Geometry
    {
        /// <summary>
        /// The storage each subclass supplies; the vertex operations here delegate to it.
        /// </summary>
        internal abstract MultiVertexGeometryImpl VertexImpl { get; }

        public int GetPointCount()
        {
            return VertexImpl.GetPointCount();
        }

        public Point2D GetXY(int index)
        {
            return VertexImpl.GetXY(index);
        }

        public void SetXY(int index, Point2D pt)
        {
            VertexImpl.SetXY(index, pt);
        }

        public Point GetPoint(int index)
        {
            // Built from the description so the point declares the same attributes; each
            // non-position value then comes from the vertex, or its default when no stream exists.
            Point p = new Point(m_description);
            Point2D xy = GetXY(index);
            p.SetXY(xy);
            foreach (VertexDescription.Semantics sem in m_description.m_semantics)
                if (sem != VertexDescription.Semantics.POSITION)
                    p.SetAttribute(sem, 0, VertexImpl.GetAttributeAsDbl(sem, index, 0));
            return p;
        }

        public Point2D[] GetCoordinates2D()
        {
            Point2D[] pts = new Point2D[GetPointCount()];
            for (int i = 0; i < pts.Length; i++)
                pts[i] = GetXY(i);
            return pts;
        }

        /// <summary>
        /// Copies vertices [beginIndex, endIndex) into dst; endIndex -1 means to the last vertex.
        /// </summary>
        public void QueryCoordinates(Point2D[] dst, int dstSize, int beginIndex, int endIndex)
        {
            // Example: with 5 points, beginIndex 2, endIndex -1 and dstSize 10, vertices 2 to 4 go
            // to dst[0..2]; dstSize caps how many are copied.
            if (endIndex < 0) endIndex = GetPointCount();
            for (int i = beginIndex, j = 0; i < endIndex && j < dstSize; i++, j++)
                dst[j] = GetXY(i);
        }

        public void QueryCoordinates(Point3D[] dst, int dstSize, int beginIndex, int endIndex)
        {
            if (endIndex < 0) endIndex = GetPointCount();
            for (int i = beginIndex, j = 0; i < endIndex && j < dstSize; i++, j++)
            {
                Point2D xy = GetXY(i);
                // Z reads NaN for every vertex when the geometry has no Z.
                dst[j] = new Point3D(xy.x, xy.y, VertexImpl.GetAttributeAsDbl(VertexDescription.Semantics.Z, i, 0));
            }
        }

        /// <summary>
        /// Any point makes it non-empty, even a path with a single vertex.
        /// </summary>
        public override bool IsEmpty()
        {
            return GetPointCount() == 0;
        }

        public override void QueryEnvelope(ref Envelope2D env)
        {
            VertexImpl.QueryEnvelope(ref env);
        }

        public override void ApplyTransformation(Transformation2D transform)
        {
            VertexImpl.ApplyTransformation(transform);
        }

        public override object _GetImpl()
        {
            return VertexImpl;
        }

        public override void AddAttribute(VertexDescription.Semantics semantics)
        {
            // The description must change first, since the storage creates a stream only for
            // declared attributes.
            base.AddAttribute(semantics);
            VertexImpl.AddAttribute(semantics);
        }

        public override void DropAllAttributes()
        {
            // Resets both levels: the description to POSITION only and the storage to its position
            // stream.
            base.DropAllAttributes();
            VertexImpl.DropAllAttributes();
        }
    }

    public class MultiPoint : MultiVertexGeometry
    {
        internal MultiPointImpl m_impl;

        public MultiPoint()
        {
            m_impl = new MultiPointImpl(this);
        }

        public MultiPoint(VertexDescription description)
            : this()
        {
            m_description = description.Copy();
        }

        internal override MultiVertexGeometryImpl VertexImpl
        {
            get { return m_impl; }
        }

        public override GeometryType GetGeometryType()
        {
            return GeometryType.enumMultiPoint;
        }

        public override int GetDimension()
        {
            return 0;
        }

        public override void SetEmpty()
        {
            // New storage drops every vertex but keeps the description; streams for extra
            // attributes are recreated empty when first requested.
            m_impl = new MultiPointImpl(this);
        }

        public void Add(double x, double y)
        {
            m_impl.AddVertex(x, y, null);
        }

        public void Add(Point point)
        {
            // Empty points are skipped, so the point count can stay the same after Add.
            if (point.IsEmpty())
                return;
            // The point's attributes are declared first so AddVertex finds a stream for each value
            // it copies.
            foreach (VertexDescription.Semantics sem in point.m_description.m_semantics)
                AddAttribute(sem);
            m_impl.AddVertex(point.GetX(), point.GetY(), point);
        }

        /// <summary>
        /// Adds points [beginIndex, endIndex) of src; endIndex -1 means to the last point.
        /// </summary>
        public void AddPoints(Point2D[] points, int count, int beginIndex, int endIndex)
        {
            // endIndex below 0 means count. Added points get defaults for attributes beyond x/y,
            // such as NaN Z when the multipoint has Z.
            if (endIndex < 0) endIndex = count;
            for (int i = beginIndex; i < endIndex; i++)
                Add(points[i].x, points[i].y);
        }

        public void AddPoints(Point3D[] points, int count, int beginIndex, int endIndex)
        {
            if (endIndex < 0) endIndex = count;
            // Z is declared even when the range adds no points.
            AddAttribute(VertexDescription.Semantics.Z);
            for (int i = beginIndex; i < endIndex; i++)
                Add(new Point(points[i].x, points[i].y, points[i].z));
        }

        public override Geometry CreateInstance()
        {
            return new MultiPoint(m_description);
        }

        public override void CopyTo(Geometry dst)
        {
            MultiPoint mp = (MultiPoint)dst;
            mp.m_description = m_description.Copy();
            m_impl.CopyTo(mp.m_impl);
        }
    }

    public abstract class MultiPath : MultiVertexGeometry
    {
        /// <summary>
        /// Path and vertex storage; SetEmpty replaces it wholesale.
        /// </summary>
        internal MultiPathImpl m_impl;

        /// <summary>
        /// Walks a multipath segment by segment; m_impl holds the walk's state.
        /// </summary>
        public class SegmentIterator
        {
            /// <summary>
            /// Created by QuerySegmentIterator, this is the same object stored in the multipath's
            /// m_iterator, so advancing either advances both.
            /// </summary>
            public MultiPathImpl.SegmentIteratorImpl m_impl;

            internal SegmentIterator(MultiPathImpl.SegmentIteratorImpl impl)
            {
                m_impl = impl;
            }

            public bool NextPath()
            {
                return m_impl.NextPath();
            }

            public bool HasNextSegment()
            {
                return m_impl.HasNextSegment();
            }

            public Segment NextSegment()
            {
                return m_impl.NextSegment();
            }

            public bool IsClosingSegment()
            {
                return m_impl.IsClosingSegment();
            }
        }

        internal MultiPath(bool bPolygon)
        {
            // bPolygon fixes whether every path counts as closed.
            m_impl = new MultiPathImpl(this, bPolygon);
        }

        internal override MultiVertexGeometryImpl VertexImpl
        {
            get { return m_impl; }
        }

        public override void SetEmpty()
        {
            // Keeps the polygon flag and the description; vertices, paths and any stored iterator
            // go.
            m_impl = new MultiPathImpl(this, m_impl.m_bPolygon);
        }

        public int GetPathCount() { return m_impl.GetPathCount(); }
        public int GetPathStart(int pathIndex) { return m_impl.GetPathStart(pathIndex); }
        public int GetPathEnd(int pathIndex) { return m_impl.GetPathEnd(pathIndex); }
        public int GetPathSize(int pathIndex) { return m_impl.GetPathSize(pathIndex); }
        public bool IsClosedPath(int pathIndex) { return m_impl.IsClosedPath(pathIndex); }

        public void StartPath(double x, double y)
        {
            // Declared attributes other than position take their defaults for this vertex.
            m_impl.StartPath(x, y, null);
        }

        public void StartPath(Point2D pt)
        {
            StartPath(pt.x, pt.y);
        }

        public void StartPath(Point pt)
        {
            // Declares the point's attributes on this multipath before the vertex is stored, so
            // its Z or M values are kept rather than replaced by defaults.
            foreach (VertexDescription.Semantics sem in pt.m_description.m_semantics)
                AddAttribute(sem);
            m_impl.StartPath(pt.GetX(), pt.GetY(), pt);
        }

        public void LineTo(double x, double y)
        {
            m_impl.LineTo(x, y, null);
        }

        public void LineTo(Point2D pt)
        {
            LineTo(pt.x, pt.y);
        }

        public void LineTo(Point pt)
        {
            foreach (VertexDescription.Semantics sem in pt.m_description.m_semantics)
                AddAttribute(sem);
            m_impl.LineTo(pt.GetX(), pt.GetY(), pt);
        }

        public void ClosePathWithLine()
        {
            m_impl.ClosePath();
        }

        public void ClosePathWithLine(int pathIndex)
        {
            // Marks a path closed by index without adding a vertex; an index outside the path
            // range throws from the list.
            m_impl.m_closed[pathIndex] = true;
        }

        public void ClosePathWithLine(double x, double y)
        {
            m_impl.ClosePath();
        }

        public void AddSegment(Segment segment, bool bStartNewPath)
        {
            // Without a new path only the end point is appended, so the segment is taken to start
            // where the current path ends.
            if (bStartNewPath || GetPathCount() == 0)
                StartPath(segment.GetStartXY());
            LineTo(segment.GetEndXY());
        }

        /// <summary>
        /// Adds the envelope's outline as a new closed path, clockwise unless bReverse.
        /// </summary>
        public void AddEnvelope(Envelope envelope, bool bReverse)
        {
            if (envelope.IsEmpty())
                return;
            Envelope2D e = envelope.GetEnvelope2D();
            // Corners run (xmin, ymin), (xmin, ymax), (xmax, ymax), (xmax, ymin); reversing
            // elements 1 to 3 gives (xmin, ymin), (xmax, ymin), (xmax, ymax), (xmin, ymax). The
            // first corner is not repeated; the path is closed by its flag.
            Point2D[] pts = { new Point2D(e.xmin, e.ymin), new Point2D(e.xmin, e.ymax), new Point2D(e.xmax, e.ymax), new Point2D(e.xmax, e.ymin) };
            if (bReverse)
                Array.Reverse(pts, 1, 3);
            StartPath(pts[0]);
            for (int i = 1; i < 4; i++)
                LineTo(pts[i]);
            ClosePathWithLine();
        }

        public void AddPath(MultiPath src, int pathIndex, bool bForward)
        {
            int start = src.GetPathStart(pathIndex), end = src.GetPathEnd(pathIndex);
            for (int k = 0; k < end - start; k++)
            {
                int i = bForward ? start + k : end - 1 - k;
                // GetPoint carries each declared attribute of the vertex; walking backwards starts
                // at the path's last vertex.
                if (k == 0) StartPath(src.GetPoint(i)); else LineTo(src.GetPoint(i));
            }
            if (src.IsClosedPath(pathIndex))
                ClosePathWithLine();
        }

        /// <summary>
        /// Adds count points of an n-by-2 array as a new path, in reverse order unless bForward.
        /// </summary>
        public void AddPath(double[,] coords, int count, bool bForward)
        {
            for (int k = 0; k < count; k++)
            {
                int i = bForward ? k : count - 1 - k;
                if (k == 0) StartPath(coords[i, 0], coords[i, 1]); else LineTo(coords[i, 0], coords[i, 1]);
            }
            // IsClosedPath already treats polygon paths as closed; the flag is set here as well.
            if (GetGeometryType() == GeometryType.enumPolygon)
                ClosePathWithLine();
        }

        public SegmentIterator QuerySegmentIterator()
        {
            MultiPathImpl.SegmentIteratorImpl it = new MultiPathImpl.SegmentIteratorImpl(m_impl);
            // Also stored on the implementation, so MultiPathImpl's NextPath and segment methods
            // follow this walk; each call starts a new walk and replaces the one stored there.
            m_impl.m_iterator = it;
            return new SegmentIterator(it);
        }

        public override double CalculateLength2D()
        {
            double len = 0;
            SegmentIterator it = QuerySegmentIterator();
            // Closed paths include their closing segment: a unit square measures 4 as a polygon
            // but 3 as an open polyline with the same vertices.
            while (it.NextPath())
                while (it.HasNextSegment())
                    len += it.NextSegment().CalculateLength2D();
            return len;
        }

        public override void CopyTo(Geometry dst)
        {
            MultiPath mp = (MultiPath)dst;
            mp.m_description = m_description.Copy();
            // With static type MultiPathImpl this calls the overload that also copies path starts
            // and closed flags.
            m_impl.CopyTo(mp.m_impl);
        }
    }

    public class Polyline : MultiPath
    {
        public Polyline()
            : base(false)
        {
        }

        public Polyline(VertexDescription description)
            : base(false)
        {
            m_description = description.Copy();
        }

        public override GeometryType GetGeometryType()
        {
            return GeometryType.enumPolyline;
        }

        public override int GetDimension()
        {
            return 1;
        }

        public override Geometry CreateInstance()
        {
            return new Polyline(m_description);
        }
    }

    /// <summary>
    /// Rings are closed implicitly. Area is positive for clockwise rings (outer rings) and
    /// negative for counterclockwise ones (holes).
    /// </summary>
    public class Polygon : MultiPath
    {
        public Polygon()
            : base(true)
        {
        }

        public Polygon(VertexDescription description)
            : base(true)
        {
            m_description = description.Copy();
        }

        public override GeometryType GetGeometryType()
        {
            return GeometryType.enumPolygon;
        }

        public override int GetDimension()
        {
            return 2;
        }

        public override Geometry CreateInstance()
        {
            return new Polygon(m_description);
        }

        public double CalculateRingArea2D(int pathIndex)
        {
            int start = GetPathStart(pathIndex), end = GetPathEnd(pathIndex);
            double sum = 0;
            for (int i = start; i < end; i++)
            {
                // The last vertex pairs with the first, closing the ring without a stored repeat;
                // a ring with no vertices sums to 0.
                Point2D a = GetXY(i), b = GetXY(i + 1 < end ? i + 1 : start);
                // Trapezoid sum. Example: ring (0, 0), (0, 1), (2, 1), (2, 0), the order
                // AddEnvelope uses, sums 0 + 4 + 0 + 0 = 4 for an area of 2; the reversed order
                // gives -2.
                sum += (b.x - a.x) * (b.y + a.y);
            }
            return sum * 0.5;
        }

        public override double CalculateArea2D()
        {
            double area = 0;
            // Signed areas add up, so a hole subtracts: an outer ring of 2 with a hole of -0.5
            // gives 1.5.
            for (int i = 0; i < GetPathCount(); i++)
                area += CalculateRingArea2D(i);
            return area;
        }

        public int GetExteriorRingCount()
        {
            int n = 0;
            for (int i = 0; i < GetPathCount(); i++)
                if (CalculateRingArea2D(i) > 0) n++;
            return n;
        }
    }
}
