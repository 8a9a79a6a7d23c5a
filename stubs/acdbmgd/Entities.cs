// Stand-in for the CAD drawing database (namespace Autodesk.AutoCAD.DatabaseServices): drawing entities. Points,
// lines, polylines (straight segments), faces and solids hold their geometry; curves are walked by parameter and
// polylines explode into lines. Texts, block references and 3D solids are kept by kind and layer only.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public abstract class Entity : DBObject
    {
        public string Layer { get; set; } = "0";

        public bool Visible { get; set; } = true;

        /// <summary>Adds the entity's one-level pieces to the collection; throws for an entity that has none.</summary>
        public virtual void Explode(DBObjectCollection entitySet) => throw new Runtime.Exception(ErrorStatus.NotApplicable, "Cannot explode " + GetType().Name);

        internal virtual IEnumerable<Point3d> Points => Enumerable.Empty<Point3d>();

        // The stand-in's file form: <entity kind layer visible [closed]><p x y z/>…</entity>

        internal XElement Write()
        {
            return new XElement("entity", new XAttribute("kind", GetType().Name), new XAttribute("layer", Layer),
                new XAttribute("visible", Visible), this is Curve curve ? new XAttribute("closed", curve.Closed) : null,
                Points.Select(p => new XElement("p", new XAttribute("x", p.X), new XAttribute("y", p.Y), new XAttribute("z", p.Z))));
        }

        internal static Entity Read(XElement x)
        {
            Point3d[] points = x.Elements("p").Select(p => new Point3d((double)p.Attribute("x"), (double)p.Attribute("y"), (double)p.Attribute("z"))).ToArray();
            bool closed = (bool?)x.Attribute("closed") ?? false;
            Entity entity;
            switch ((string)x.Attribute("kind"))
            {
                case nameof(DBPoint): entity = new DBPoint(points[0]); break;
                case nameof(Line): entity = new Line(points[0], points[1]); break;
                case nameof(Polyline): entity = new Polyline(points, closed); break;
                case nameof(Polyline2d): entity = new Polyline2d(points, closed); break;
                case nameof(Polyline3d): entity = new Polyline3d(points, closed); break;
                case nameof(Face): entity = new Face(points[0], points[1], points[2], points[3], true, true, true, true); break;
                case nameof(Solid): entity = new Solid(points[0], points[1], points[2], points[3]); break;
                case nameof(MText): entity = new MText(); break;
                case nameof(DBText): entity = new DBText(); break;
                case nameof(BlockReference): entity = new BlockReference(); break;
                case nameof(Solid3d): entity = new Solid3d(); break;
                default: throw new Runtime.Exception(ErrorStatus.BadDwgFile, "Unknown entity " + (string)x.Attribute("kind"));
            }
            entity.Layer = (string)x.Attribute("layer");
            entity.Visible = (bool)x.Attribute("visible");
            return entity;
        }
    }

    /// <summary>A curve walked by a parameter from StartParam to EndParam.</summary>
    public abstract class Curve : Entity
    {
        public abstract double StartParam { get; }

        public abstract double EndParam { get; }

        public abstract bool Closed { get; set; }

        public abstract Point3d GetPointAtParameter(double value);
    }

    public class DBPoint : Entity
    {
        public DBPoint(Point3d position) => Position = position;

        public Point3d Position { get; set; }

        internal override IEnumerable<Point3d> Points => new[] { Position };
    }

    /// <summary>A straight segment; its parameter is the distance from the start point.</summary>
    public class Line : Curve
    {
        public Line(Point3d pointer1, Point3d pointer2)
        {
            StartPoint = pointer1;
            EndPoint = pointer2;
        }

        public Point3d StartPoint { get; set; }

        public Point3d EndPoint { get; set; }

        private double Length => Math.Sqrt(Square(EndPoint.X - StartPoint.X) + Square(EndPoint.Y - StartPoint.Y) + Square(EndPoint.Z - StartPoint.Z));

        private static double Square(double d) => d * d;

        public override double StartParam => 0;

        public override double EndParam => Length;

        public override bool Closed
        {
            get => false;
            set { }
        }

        public override Point3d GetPointAtParameter(double value)
        {
            double t = Length == 0 ? 0 : value / Length;
            return VertexCurve.Between(StartPoint, EndPoint, t);
        }

        internal override IEnumerable<Point3d> Points => new[] { StartPoint, EndPoint };
    }

    /// <summary>A polyline of straight segments; parameter i is vertex i. It explodes into its segments as lines.</summary>
    public abstract class VertexCurve : Curve
    {
        internal readonly List<Point3d> Vertices;
        private bool _closed;

        internal VertexCurve(IEnumerable<Point3d> vertices, bool closed)
        {
            Vertices = vertices.ToList();
            _closed = closed;
        }

        public override bool Closed
        {
            get => _closed;
            set => _closed = value;
        }

        public override double StartParam => 0;

        public override double EndParam => Math.Max(0, Closed ? Vertices.Count : Vertices.Count - 1);

        internal static Point3d Between(Point3d a, Point3d b, double t) =>
            new Point3d(a.X + (b.X - a.X) * t, a.Y + (b.Y - a.Y) * t, a.Z + (b.Z - a.Z) * t);

        public override Point3d GetPointAtParameter(double value)
        {
            if (value < StartParam || value > EndParam || Vertices.Count == 0)
                throw new Runtime.Exception(ErrorStatus.NotApplicable, "Parameter out of range: " + value.ToString(CultureInfo.InvariantCulture));
            int segment = Math.Min((int)Math.Floor(value), Math.Max(0, (int)EndParam - 1));
            return Between(Vertices[segment], Vertices[(segment + 1) % Vertices.Count], value - segment);
        }

        public override void Explode(DBObjectCollection entitySet)
        {
            int segments = Closed ? Vertices.Count : Vertices.Count - 1;
            for (int i = 0; i < segments; i++)
                entitySet.Add(new Line(Vertices[i], Vertices[(i + 1) % Vertices.Count]) { Layer = Layer });
        }

        internal override IEnumerable<Point3d> Points => Vertices;
    }

    /// <summary>A lightweight polyline in the XY plane.</summary>
    public class Polyline : VertexCurve
    {
        public Polyline() : base(Enumerable.Empty<Point3d>(), false)
        {
        }

        internal Polyline(IEnumerable<Point3d> vertices, bool closed) : base(vertices, closed)
        {
        }

        /// <summary>Inserts a vertex; segments are straight, so only a bulge of 0 is held.</summary>
        public void AddVertexAt(int index, Point2d pt, double bulge, double startWidth, double endWidth)
        {
            // The widths are ignored and a nonzero bulge throws here, while AutoCAD keeps vertex
            // widths and draws a bulged segment as an arc.
            if (bulge != 0) throw new NotSupportedException("This stand-in holds straight polyline segments only");
            Vertices.Insert(index, new Point3d(pt.X, pt.Y, 0));
        }
    }

    public class Polyline2d : VertexCurve
    {
        internal Polyline2d(IEnumerable<Point3d> vertices, bool closed) : base(vertices, closed)
        {
        }
    }

    public class Polyline3d : VertexCurve
    {
        internal Polyline3d(IEnumerable<Point3d> vertices, bool closed) : base(vertices, closed)
        {
        }
    }

    /// <summary>A 3D face of four corners.</summary>
    public class Face : Entity
    {
        private readonly Point3d[] _vertices;

        /// <summary>
        /// The four edge visibility flags are dropped in this stub, unlike AutoCAD, which keeps
        /// each edge's flag on the face.
        /// </summary>
        public Face(Point3d pt0, Point3d pt1, Point3d pt2, Point3d pt3, bool edge0visible, bool edge1visible, bool edge2visible, bool edge3visible) =>
            _vertices = new[] { pt0, pt1, pt2, pt3 };

        public Point3d GetVertexAt(short index) => _vertices[index];

        internal override IEnumerable<Point3d> Points => _vertices;
    }

    /// <summary>A filled 2D solid of four corners.</summary>
    public class Solid : Entity
    {
        private readonly Point3d[] _points;

        public Solid(Point3d pointer1, Point3d pointer2, Point3d pointer3, Point3d pointer4) =>
            _points = new[] { pointer1, pointer2, pointer3, pointer4 };

        public Point3d GetPointAt(short index) => _points[index];

        internal override IEnumerable<Point3d> Points => _points;
    }

    /// <summary>
    /// These kinds keep only their layer and visibility in this stub: no text, block or body data,
    /// so the file holds no points for them.
    /// </summary>
    public class MText : Entity
    {
    }

    public class DBText : Entity
    {
    }

    /// <summary>
    /// Explode on a block reference throws here, unlike AutoCAD, which gives the entities of the
    /// referenced block.
    /// </summary>
    public class BlockReference : Entity
    {
    }

    public class Solid3d : Entity
    {
    }
}
