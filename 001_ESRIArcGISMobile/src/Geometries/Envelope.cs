using System;
using System.Collections.Generic;
using System.IO;

namespace ESRI.ArcGIS.Mobile.Geometries
{
    /// <summary>
    /// An axis-aligned rectangle given by its minimum and maximum X and Y. An envelope with a NaN
    /// bound, or a minimum above its maximum, is empty. Most members change the envelope in place
    /// and return it, so calls can be chained.
    /// </summary>
    public sealed class Envelope : Geometry
    {
        private double _xMin = double.NaN;
        private double _yMin = double.NaN;
        private double _xMax = double.NaN;
        private double _yMax = double.NaN;

        /// <summary>
        /// Creates an empty envelope.
        /// </summary>
        public Envelope()
        {
        }

        public Envelope(double xMin, double yMin, double xMax, double yMax)
        {
            SetBounds(xMin, yMin, xMax, yMax);
        }

        public Envelope(Coordinate coordinate1, Coordinate coordinate2)
        {
            Initialize(coordinate1, coordinate2);
        }

        public Envelope(Coordinate center, double width, double height)
        {
            Initialize(center, width, height);
        }

        /// <summary>
        /// A zero-area envelope at the coordinate.
        /// </summary>
        public Envelope(Coordinate coordinate)
        {
            Initialize(coordinate, coordinate);
        }

        public Envelope(Envelope envelope)
        {
            Initialize(envelope);
        }

        /// <summary>
        /// The bounding box of the coordinates.
        /// </summary>
        public Envelope(CoordinateCollection coordinates)
        {
            Initialize(coordinates);
        }

        /// <summary>
        /// The bounding box of all coordinates of the parts.
        /// </summary>
        internal Envelope(IEnumerable<CoordinateCollection> parts)
        {
            if (parts == null)
            {
                return;
            }
            foreach (CoordinateCollection part in parts)
            {
                if (part == null)
                {
                    continue;
                }
                foreach (Coordinate coordinate in part)
                {
                    Union(coordinate);
                }
            }
        }

        public double XMin
        {
            get { return _xMin; }
            set { _xMin = value; }
        }

        public double YMin
        {
            get { return _yMin; }
            set { _yMin = value; }
        }

        public double XMax
        {
            get { return _xMax; }
            set { _xMax = value; }
        }

        public double YMax
        {
            get { return _yMax; }
            set { _yMax = value; }
        }

        /// <summary>
        /// Zero for an empty envelope. Setting it keeps the center.
        /// </summary>
        public double Width
        {
            get { return IsEmpty ? 0 : _xMax - _xMin; }
            set
            {
                double center = XCenter;
                _xMin = center - value / 2;
                _xMax = center + value / 2;
            }
        }

        /// <summary>
        /// Zero for an empty envelope. Setting it keeps the center.
        /// </summary>
        public double Height
        {
            get { return IsEmpty ? 0 : _yMax - _yMin; }
            set
            {
                double center = YCenter;
                _yMin = center - value / 2;
                _yMax = center + value / 2;
            }
        }

        public double XCenter
        {
            get { return (_xMin + _xMax) / 2; }
        }

        public double YCenter
        {
            get { return (_yMin + _yMax) / 2; }
        }

        public Coordinate Center
        {
            get { return GetCenter(); }
        }

        public Coordinate GetCenter()
        {
            return IsEmpty ? new Coordinate() : new Coordinate(XCenter, YCenter);
        }

        public Coordinate UpperLeft
        {
            get { return new Coordinate(_xMin, _yMax); }
        }

        public Coordinate UpperRight
        {
            get { return new Coordinate(_xMax, _yMax); }
        }

        public Coordinate LowerLeft
        {
            get { return new Coordinate(_xMin, _yMin); }
        }

        public Coordinate LowerRight
        {
            get { return new Coordinate(_xMax, _yMin); }
        }

        public Coordinate GetBottomLeft()
        {
            return LowerLeft;
        }

        public override bool IsEmpty
        {
            get
            {
                return double.IsNaN(_xMin) || double.IsNaN(_yMin) || double.IsNaN(_xMax) || double.IsNaN(_yMax)
                    || _xMin > _xMax || _yMin > _yMax;
            }
        }

        public void SetEmpty()
        {
            _xMin = _yMin = _xMax = _yMax = double.NaN;
        }

        public override void Clear()
        {
            SetEmpty();
        }

        private void SetBounds(double xMin, double yMin, double xMax, double yMax)
        {
            _xMin = Math.Min(xMin, xMax);
            _xMax = Math.Max(xMin, xMax);
            _yMin = Math.Min(yMin, yMax);
            _yMax = Math.Max(yMin, yMax);
        }

        /// <summary>
        /// The envelope spanned by two corners, in any order; empty when either is null or empty.
        /// </summary>
        public void Initialize(Coordinate coordinate1, Coordinate coordinate2)
        {
            if (coordinate1 == null || coordinate2 == null || coordinate1.IsEmpty || coordinate2.IsEmpty)
            {
                SetEmpty();
                return;
            }
            SetBounds(coordinate1.X, coordinate1.Y, coordinate2.X, coordinate2.Y);
        }

        /// <summary>
        /// The envelope of the given width and height around the center.
        /// </summary>
        public void Initialize(Coordinate center, double width, double height)
        {
            if (center == null || center.IsEmpty)
            {
                SetEmpty();
                return;
            }
            SetBounds(center.X - width / 2, center.Y - height / 2, center.X + width / 2, center.Y + height / 2);
        }

        public void Initialize(Envelope envelope)
        {
            if (envelope == null)
            {
                SetEmpty();
                return;
            }
            _xMin = envelope._xMin;
            _yMin = envelope._yMin;
            _xMax = envelope._xMax;
            _yMax = envelope._yMax;
        }

        public void Initialize(CoordinateCollection coordinates)
        {
            SetEmpty();
            if (coordinates == null)
            {
                return;
            }
            foreach (Coordinate coordinate in coordinates)
            {
                Union(coordinate);
            }
        }

        /// <summary>
        /// Grows this envelope to take in the other; an empty or null other leaves it as it is.
        /// </summary>
        public Envelope Union(Envelope envelope)
        {
            if (envelope == null || envelope.IsEmpty)
            {
                return this;
            }
            if (IsEmpty)
            {
                Initialize(envelope);
                return this;
            }
            _xMin = Math.Min(_xMin, envelope._xMin);
            _yMin = Math.Min(_yMin, envelope._yMin);
            _xMax = Math.Max(_xMax, envelope._xMax);
            _yMax = Math.Max(_yMax, envelope._yMax);
            return this;
        }

        public Envelope Union(Coordinate coordinate)
        {
            if (coordinate == null || coordinate.IsEmpty)
            {
                return this;
            }
            if (IsEmpty)
            {
                Initialize(coordinate, coordinate);
                return this;
            }
            _xMin = Math.Min(_xMin, coordinate.X);
            _yMin = Math.Min(_yMin, coordinate.Y);
            _xMax = Math.Max(_xMax, coordinate.X);
            _yMax = Math.Max(_yMax, coordinate.Y);
            return this;
        }

        /// <summary>
        /// True when the two envelopes share at least one point (touching edges count).
        /// </summary>
        public bool Intersects(Envelope envelope)
        {
            if (envelope == null || IsEmpty || envelope.IsEmpty)
            {
                return false;
            }
            return envelope._xMin <= _xMax && envelope._xMax >= _xMin
                && envelope._yMin <= _yMax && envelope._yMax >= _yMin;
        }

        /// <summary>
        /// True when the other envelope lies inside this one (edges included).
        /// </summary>
        public bool Contains(Envelope envelope)
        {
            if (envelope == null || IsEmpty || envelope.IsEmpty)
            {
                return false;
            }
            return envelope._xMin >= _xMin && envelope._xMax <= _xMax
                && envelope._yMin >= _yMin && envelope._yMax <= _yMax;
        }

        public bool Contains(Coordinate coordinate)
        {
            if (coordinate == null || coordinate.IsEmpty || IsEmpty)
            {
                return false;
            }
            return coordinate.X >= _xMin && coordinate.X <= _xMax && coordinate.Y >= _yMin && coordinate.Y <= _yMax;
        }

        public bool Within(Envelope envelope)
        {
            return envelope != null && envelope.Contains(this);
        }

        /// <summary>
        /// Cuts this envelope down to its overlap with the other; no overlap leaves it empty.
        /// </summary>
        public Envelope Clip(Envelope envelope)
        {
            if (!Intersects(envelope))
            {
                SetEmpty();
                return this;
            }
            _xMin = Math.Max(_xMin, envelope._xMin);
            _yMin = Math.Max(_yMin, envelope._yMin);
            _xMax = Math.Min(_xMax, envelope._xMax);
            _yMax = Math.Min(_yMax, envelope._yMax);
            return this;
        }

        /// <summary>
        /// The parts of this envelope outside the other, as up to four non-overlapping envelopes.
        /// </summary>
        public ICollection<Envelope> Subtract(Envelope envelope)
        {
            List<Envelope> result = new List<Envelope>();
            if (IsEmpty)
            {
                return result;
            }
            if (!Intersects(envelope))
            {
                result.Add(new Envelope(this));
                return result;
            }
            double innerYMin = Math.Max(_yMin, envelope._yMin);
            double innerYMax = Math.Min(_yMax, envelope._yMax);
            if (envelope._yMax < _yMax)
            {
                result.Add(new Envelope(_xMin, envelope._yMax, _xMax, _yMax));
            }
            if (envelope._yMin > _yMin)
            {
                result.Add(new Envelope(_xMin, _yMin, _xMax, envelope._yMin));
            }
            if (envelope._xMin > _xMin)
            {
                result.Add(new Envelope(_xMin, innerYMin, envelope._xMin, innerYMax));
            }
            if (envelope._xMax < _xMax)
            {
                result.Add(new Envelope(envelope._xMax, innerYMin, _xMax, innerYMax));
            }
            return result;
        }

        /// <summary>
        /// Scales the envelope about its center by the factor (1.3 makes it 30% wider and higher).
        /// </summary>
        public Envelope Resize(double factor)
        {
            return Resize(Width * (factor - 1) / 2, Height * (factor - 1) / 2);
        }

        /// <summary>
        /// Moves the left and right edges outwards by dx and the bottom and top edges by dy
        /// (inwards when negative).
        /// </summary>
        public Envelope Resize(double dx, double dy)
        {
            if (IsEmpty)
            {
                return this;
            }
            return Inflate(dx, dy);
        }

        /// <summary>
        /// Moves the left and right edges outwards by the distance (inwards when negative).
        /// </summary>
        public Envelope ResizeX(double distance)
        {
            _xMin -= distance;
            _xMax += distance;
            return this;
        }

        /// <summary>
        /// Moves the bottom and top edges outwards by the distance (inwards when negative).
        /// </summary>
        public Envelope ResizeY(double distance)
        {
            _yMin -= distance;
            _yMax += distance;
            return this;
        }

        /// <summary>
        /// Moves every edge outwards by the distances.
        /// </summary>
        public Envelope Inflate(double dx, double dy)
        {
            ResizeX(dx);
            return ResizeY(dy);
        }

        /// <summary>
        /// A new envelope scaled about the same center by the factor; this one is left as it is.
        /// </summary>
        public Envelope Expand(double factor)
        {
            return new Envelope(this).Resize(factor);
        }

        public Envelope Offset(double dx, double dy)
        {
            OffsetX(dx);
            return OffsetY(dy);
        }

        public Envelope OffsetX(double dx)
        {
            _xMin += dx;
            _xMax += dx;
            return this;
        }

        public Envelope OffsetY(double dy)
        {
            _yMin += dy;
            _yMax += dy;
            return this;
        }

        /// <summary>
        /// Moves the envelope so that its center is at the coordinate; the size stays.
        /// </summary>
        public Envelope CenterAt(Coordinate center)
        {
            if (center == null)
            {
                throw new ArgumentNullException("center");
            }
            return CenterAt(center.X, center.Y);
        }

        public Envelope CenterAt(double x, double y)
        {
            if (IsEmpty)
            {
                return this;
            }
            return Offset(x - XCenter, y - YCenter);
        }

        /// <summary>
        /// The closed ring of the corners, clockwise from the lower left.
        /// </summary>
        public CoordinateCollection GetCoordinateCollection()
        {
            CoordinateCollection ring = new CoordinateCollection();
            if (IsEmpty)
            {
                return ring;
            }
            ring.Add(new Coordinate(_xMin, _yMin));
            ring.Add(new Coordinate(_xMin, _yMax));
            ring.Add(new Coordinate(_xMax, _yMax));
            ring.Add(new Coordinate(_xMax, _yMin));
            ring.Add(new Coordinate(_xMin, _yMin));
            return ring;
        }

        /// <summary>
        /// The envelope's ring as its single part; a copy, so edits to it leave the envelope alone.
        /// </summary>
        public override IList<CoordinateCollection> Parts
        {
            get
            {
                List<CoordinateCollection> parts = new List<CoordinateCollection>();
                if (!IsEmpty)
                {
                    parts.Add(GetCoordinateCollection());
                }
                return parts.AsReadOnly();
            }
        }

        public override Envelope Extent
        {
            get { return new Envelope(this); }
        }

        public override GeometryType GeometryType
        {
            get { return GeometryType.Envelope; }
        }

        internal override ShapeType ESRIShapeType
        {
            get { return ShapeType.Polygon; }
        }

        public override GeometryDimension Dimension
        {
            get { return GeometryDimension.Area; }
        }

        public override GeometryDimension BoundaryDimension
        {
            get { return GeometryDimension.Line; }
        }

        public override bool Validate()
        {
            return IsValid;
        }

        public override IGeometry Clone()
        {
            return new Envelope(this);
        }

        public override string ToString()
        {
            return string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}, {1}, {2}, {3}", _xMin, _yMin, _xMax, _yMax);
        }

        public override bool EquivalentTo(IGeometry other)
        {
            Envelope envelope = other as Envelope;
            if (envelope == null)
            {
                return false;
            }
            if (IsEmpty || envelope.IsEmpty)
            {
                return IsEmpty && envelope.IsEmpty;
            }
            return _xMin == envelope._xMin && _yMin == envelope._yMin && _xMax == envelope._xMax && _yMax == envelope._yMax;
        }

        /// <summary>
        /// Writes the bounds to a server request: minimum X and Y, then maximum X and Y.
        /// </summary>
        internal void WriteBinary(BinaryWriter writer)
        {
            if (writer == null)
            {
                throw new ArgumentNullException("writer");
            }
            writer.Write(_xMin);
            writer.Write(_yMin);
            writer.Write(_xMax);
            writer.Write(_yMax);
        }

        /// <summary>
        /// Exported as the polygon of its ring.
        /// </summary>
        public override byte[] ExportToEsriShape()
        {
            Polygon polygon = new Polygon();
            polygon.AddPart(GetCoordinateCollection());
            return polygon.ExportToEsriShape();
        }

        /// <summary>
        /// Takes the bounding box that a polyline, polygon or multipoint shape carries right after
        /// its shape type.
        /// </summary>
        protected override void ImportFromEsriShape(BinaryReader br)
        {
            double xMin = br.ReadDouble();
            double yMin = br.ReadDouble();
            double xMax = br.ReadDouble();
            double yMax = br.ReadDouble();
            SetBounds(xMin, yMin, xMax, yMax);
        }

        public override void AddCoordinate(Coordinate coordinate)
        {
            Union(coordinate);
        }

        public override void AddCoordinates(CoordinateCollection coordinates)
        {
            if (coordinates == null)
            {
                throw new ArgumentNullException("coordinates");
            }
            foreach (Coordinate coordinate in coordinates)
            {
                Union(coordinate);
            }
        }

        public override void InsertCoordinate(Coordinate coordinate)
        {
            Union(coordinate);
        }

        public override void InsertCoordinates(CoordinateCollection coordinates)
        {
            AddCoordinates(coordinates);
        }

        public override void InsertCoordinateAfter(Coordinate coordinate)
        {
            Union(coordinate);
        }

        public override void InsertCoordinatesAfter(CoordinateCollection coordinates)
        {
            AddCoordinates(coordinates);
        }
    }
}
