using System;
using System.IO;

namespace ESRI.ArcGIS.Mobile.Geometries
{
    /// <summary>
    /// A zero-dimensional geometry at one <see cref="Coordinate"/>. Like a Multipoint it always has
    /// exactly one part; that part holds the point's single coordinate.
    /// </summary>
    public sealed class Point : Geometry
    {
        /// <summary>
        /// Creates an empty point.
        /// </summary>
        public Point()
            : this(new Coordinate())
        {
        }

        public Point(double x, double y)
            : this(new Coordinate(x, y))
        {
        }

        /// <summary>
        /// The coordinate passed in becomes the point's coordinate itself, not a copy of it.
        /// </summary>
        public Point(Coordinate coordinate)
        {
            if (coordinate == null)
            {
                throw new ArgumentNullException("coordinate");
            }
            RaiseEvents = false;
            CoordinateCollection part = new CoordinateCollection();
            part.Add(coordinate);
            Parts.Add(part);
            RaiseEvents = true;
        }

        public Coordinate Coordinate
        {
            get { return Parts[0][0]; }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("value");
                }
                Parts[0][0] = value;
            }
        }

        public double X
        {
            get { return Coordinate.X; }
            set { Coordinate.X = value; }
        }

        public double Y
        {
            get { return Coordinate.Y; }
            set { Coordinate.Y = value; }
        }

        public override GeometryType GeometryType
        {
            get { return GeometryType.Point; }
        }

        internal override ShapeType ESRIShapeType
        {
            get { return ShapeType.Point; }
        }

        public override GeometryDimension Dimension
        {
            get { return GeometryDimension.Point; }
        }

        /// <summary>
        /// A point has no boundary.
        /// </summary>
        public override GeometryDimension BoundaryDimension
        {
            get { return GeometryDimension.False; }
        }

        public override bool IsEmpty
        {
            get { return Coordinate.IsEmpty; }
        }

        public override bool IsValid
        {
            get { return !IsEmpty && Parts.Count == 1 && Parts[0].Count == 1; }
        }

        public override bool Validate()
        {
            return IsValid;
        }

        public override Envelope Extent
        {
            get { return IsEmpty ? new Envelope() : new Envelope(Coordinate, Coordinate); }
        }

        public override string ToString()
        {
            return Properties.Resources.GeometryType_Point;
        }

        public override IGeometry Clone()
        {
            return new Point(Coordinate.Clone());
        }

        public override bool EquivalentTo(IGeometry other)
        {
            Point otherPoint = other as Point;
            if (otherPoint == null)
            {
                return false;
            }
            return Coordinate.EquivalentTo(otherPoint.Coordinate);
        }

        /// <summary>
        /// Makes the point empty; it keeps its single part.
        /// </summary>
        public override void Clear()
        {
            Coordinate = new Coordinate();
        }

        /// <summary>
        /// The ESRI shape of a point: shape type 1 followed by X and Y, little endian.
        /// </summary>
        public override byte[] ExportToEsriShape()
        {
            using (MemoryStream stream = new MemoryStream(20))
            using (BinaryWriter writer = new BinaryWriter(stream))
            {
                writer.Write((int)ShapeType.Point);
                writer.Write(Coordinate.X);
                writer.Write(Coordinate.Y);
                writer.Flush();
                return stream.ToArray();
            }
        }

        /// <summary>
        /// Reads X and Y; the shape type has been read already.
        /// </summary>
        protected override void ImportFromEsriShape(BinaryReader br)
        {
            double x = br.ReadDouble();
            double y = br.ReadDouble();
            Coordinate = new Coordinate(x, y);
        }

        /// <summary>
        /// A point can neither gain nor lose a part.
        /// </summary>
        protected override void OnGeometryChanged(GeometryChangedEventArgs e)
        {
            try
            {
                switch (e.GeometryChangedType)
                {
                    case GeometryChangedType.PartAdded:
                    case GeometryChangedType.PartDeleted:
                    case GeometryChangedType.Cleared:
                        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidPointOperation);
                }
            }
            finally
            {
                base.OnGeometryChanged(e);
            }
        }

        public override int CurrentPartIndex
        {
            get { return 0; }
            set { return; }
        }

        /// <summary>
        /// A point holds one coordinate: adding one places the point there.
        /// </summary>
        public override void AddCoordinate(Coordinate coordinate)
        {
            if (coordinate == null)
            {
                throw new ArgumentNullException("coordinate");
            }
            Coordinate = coordinate;
            CurrentCoordinateIndex = 0;
        }

        public override void AddCoordinates(CoordinateCollection coordinates)
        {
            if (coordinates == null)
            {
                throw new ArgumentNullException("coordinates");
            }
            if (coordinates.Count == 0)
            {
                return;
            }
            AddCoordinate(coordinates[coordinates.Count - 1]);
        }

        public override void InsertCoordinate(Coordinate coordinate)
        {
            AddCoordinate(coordinate);
        }

        public override void InsertCoordinates(CoordinateCollection coordinates)
        {
            AddCoordinates(coordinates);
        }

        public override void InsertCoordinateAfter(Coordinate coordinate)
        {
            AddCoordinate(coordinate);
        }

        public override void InsertCoordinatesAfter(CoordinateCollection coordinates)
        {
            AddCoordinates(coordinates);
        }
    }
}
