/*
 * Defines the shared base of the point, multipoint, polyline and polygon classes: a list of
 * coordinate parts, an editing cursor over them, and conversion to other forms. Factory methods
 * pick a subclass from a GeometryType or from the type tag at the start of an ESRI shape buffer,
 * and the subclass reads the rest. Spatial tests, distance and buffering first turn the geometry
 * into an aldeVio geometry with ConvertGeometry, then run an operator from OperatorFactoryLocal.
 * Changes to the part collection come back through OnGeometryChanged, which moves the current part
 * and coordinate indexes before raising GeometryChanged. The RaiseEvents flag mutes this class's
 * events and the part collection's list-changed events together.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using aldeVio;
using ESRI.ArcGIS.Mobile.Properties;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using SpatialReference = ESRI.ArcGIS.Mobile.SpatialReferences.SpatialReference;

namespace ESRI.ArcGIS.Mobile.Geometries
{
    public abstract class Geometry : IGeometry, IBoundable, IXmlSerializable, IGeometryConstruction, IBorgGeometry
    {
        /// <summary>
        /// Holds every part (ring, path or point set) of the geometry; the cursor indexes, extent,
        /// nearest-vertex searches and export arrays are all computed from it.
        /// </summary>
        private PartCollection _parts;

        /// <summary>
        /// Gates GeometryChanged, CurrentPartIndexChanged and CurrentCoordinateIndexChanged; cursor
        /// bookkeeping in OnGeometryChanged still runs while this is false.
        /// </summary>
        private bool _raiseEvents = true;

        /// <summary>
        /// Editing cursor: -1 means no current part or no current coordinate; otherwise these are
        /// indexes into Parts and into the current part.
        /// </summary>
        private int _currentPartIndex = -1;
        private int _currentCoordinateIndex = -1;

        public event EventHandler<GeometryChangedEventArgs> GeometryChanged;
        public event EventHandler CurrentPartIndexChanged;
        public event EventHandler CurrentCoordinateIndexChanged;

        internal Geometry()
            : this(false)
        { }

        /// <summary>
        /// The isPolygon flag goes to the part collection; the handler is attached here so every
        /// later edit to the parts reaches OnGeometryChanged.
        /// </summary>
        internal Geometry(bool isPolygon)
        {
            _parts = new PartCollection(isPolygon);
            _parts.ListChanged += OnPartCollectionChanged;
        }

        private void OnPartCollectionChanged(object sender, GeometryChangedEventArgs e)
        {
            OnGeometryChanged(e);
        }

        internal bool RaiseEvents
        {
            get { return _raiseEvents; }
            // Passing the flag to the part collection as well keeps batch edits from raising list
            // events one at a time.
            set
            {
                _raiseEvents = value;
                _parts.RaiseListChangedEvents = value;
            }
        }

        /// <summary>
        /// Returns an empty instance of the matching subclass; any other value, Envelope included,
        /// throws.
        /// </summary>
        public static Geometry Create(GeometryType type)
        {
            switch (type)
            {
                case GeometryType.Point:
                    return new Point();

                case GeometryType.Multipoint:
                    return new Multipoint();

                case GeometryType.Polyline:
                    return new Polyline();

                case GeometryType.Polygon:
                    return new Polygon();
                     
                default:
                    throw new InvalidOperationException(Resources.InvalidOperationException_UnsupportedGeometryType);
            }
        }
         
        /// <summary>
        /// An empty array throws ArgumentNullException just as null does.
        /// </summary>
        public static Geometry CreateFromEsriShape(byte[] byteArray)
        {
            if (byteArray == null || byteArray.Length == 0)
            {
                throw new ArgumentNullException("byteArray");
            }

            Geometry geometry = null;
            using (BinaryReader br = new BinaryReader(new MemoryStream(byteArray)))
            {
                // Read in the type and create the necessary geometry.
                var shapeType = (ShapeType)br.ReadInt32();
                // The Z, M and ZM variants of each family map to the same class as the plain type,
                // so the first four bytes only choose the class.
                switch (shapeType)
                {
                    case ShapeType.Point:
                    case ShapeType.PointZ:
                    case ShapeType.PointM:
                    case ShapeType.PointZM:
                        geometry = new Point();
                        break;

                    case ShapeType.Multipoint:
                    case ShapeType.MultipointZ:
                    case ShapeType.MultipointM:
                    case ShapeType.MultipointZM:
                        geometry = new Multipoint();
                        break;

                    case ShapeType.Polyline:
                    case ShapeType.PolylineZ:
                    case ShapeType.PolylineM:
                    case ShapeType.PolylineZM:
                        geometry = new Polyline();
                        break;

                    case ShapeType.Polygon:
                    case ShapeType.PolygonZ:
                    case ShapeType.PolygonM:
                    case ShapeType.PolygonZM:
                        geometry = new Polygon();
                        break;
                    default:
                        throw new InvalidOperationException(Resources.InvalidOperationException_UnsupportedShapeType);
                }
                // The reader is already past the four-byte type tag, so the subclass reads the
                // shape body from there.
                geometry.ImportFromEsriShape(br);
            }
            return geometry;
        }

        /// <summary>
        /// Unlike CreateFromEsriShape, a null or empty buffer here returns null instead of
        /// throwing; only the spatial reference is required.
        /// </summary>
        public static Geometry CreateFromWgs84EsriShape(SpatialReference spatialReference, byte[] buffer)
        {
            if (spatialReference == null)
            {
                throw new ArgumentNullException("spatialReference");
            }

            if (buffer == null || buffer.Length == 0)
            {
                return null;
            }

            // The spatial reference turns the WGS84 shape into its own coordinates before the
            // usual parse.
            byte[] byteArray = spatialReference.FromWgs84EsriShape(buffer);
            return CreateFromEsriShape(byteArray);
        }

        public abstract GeometryType GeometryType { get; }
        internal abstract ShapeType ESRIShapeType { get; }

        public virtual bool IsGeometryCollection
        {
            get { return false; }
        }

        public abstract bool IsEmpty { get; }

        /// <summary>
        /// By default a geometry counts as valid as soon as it is not empty; subclasses may
        /// override this.
        /// </summary>
        public virtual bool IsValid
        {
            get { return !IsEmpty; }
        }

        public abstract bool Validate();

        public virtual void Clear()
        { }

        public abstract GeometryDimension Dimension { get; }
        public abstract GeometryDimension BoundaryDimension { get; }

        public abstract IGeometry Clone();

        /// <summary>
        /// Builds a new Envelope from the parts on every read, so the result reflects the parts as
        /// they are at the time of the call.
        /// </summary>
        public virtual Envelope Extent
        {
            get { return new Envelope(_parts); }
        }

        /// <summary>
        /// The extent, in the form the older cache and map code asks for it.
        /// </summary>
        public Envelope GetExtent()
        {
            return Extent;
        }

        public abstract override string ToString();

        public abstract bool EquivalentTo(IGeometry other);

        /// <summary>
        /// Disjoint, Touches, Intersects, Crosses and Within all send their test through Relate,
        /// which converts both geometries and returns false for a null argument.
        /// </summary>
        public virtual bool Disjoint(IGeometry geometry)
        {
            return Relate(geometry, GeometricRelationshipType.Disjoint);
        }

        public virtual bool Touches(IGeometry geometry)
        {
            return Relate(geometry, GeometricRelationshipType.Touch);
        }

        public virtual bool Intersects(IGeometry geometry)
        {
            return Relate(geometry, GeometricRelationshipType.Intersect);
        }

        public virtual bool Crosses(IGeometry geometry)
        {
            return Relate(geometry, GeometricRelationshipType.Cross);
        }

        public virtual bool Within(IGeometry geometry)
        {
            return Relate(geometry, GeometricRelationshipType.Within);
        }

        /// <summary>
        /// Because ConvertGeometry throws ArgumentException for an empty geometry, calling this on
        /// an empty geometry (or passing one) throws instead of returning false.
        /// </summary>
        public virtual bool Relate(IGeometry geometry, GeometricRelationshipType relationship)
        {
            if (geometry == null)
            {
                return false;
            }
            return ((IBorgGeometry)this).Relate(((IGeometry)this).ConvertGeometry(), geometry.ConvertGeometry(), relationship);
        }

        bool IBorgGeometry.Relate(aldeVio.Geometry inputGeometry1, aldeVio.Geometry inputGeometry2, GeometricRelationshipType relationship)
        {
            if (inputGeometry2 == null) // If the target is null, don't attempt and fail.
            {
                return false;
            }

            // The Envelop relationship returns true without any test and before simplification.
            if (relationship == GeometricRelationshipType.Envelop)
            {
                return true;
            }

            // Both inputs are simplified before the relation operator runs, so the operator sees
            // the simplified forms and not the raw vertex lists.
            var geometryOperator = (aldeVio.OperatorSimplify)OperatorFactoryLocal.GetInstance().GetOperator(aldeVio.Operator.OperatorType.Simplify);

            inputGeometry1 = geometryOperator.Execute(inputGeometry1, null, true, null);
            inputGeometry2 = geometryOperator.Execute(inputGeometry2, null, true, null);

            switch (relationship)
            {
                case (GeometricRelationshipType.Contain):
                    var contains = (aldeVio.OperatorContains)OperatorFactoryLocal.GetInstance().GetOperator(aldeVio.Operator.OperatorType.Contains);
                    return ((aldeVio.OperatorSimpleRelation)contains).Execute(inputGeometry1, inputGeometry2, null, null);

                case (GeometricRelationshipType.Disjoint):
                    var disjoint = (aldeVio.OperatorDisjoint)OperatorFactoryLocal.GetInstance().GetOperator(aldeVio.Operator.OperatorType.Disjoint);
                    return ((aldeVio.OperatorSimpleRelation)disjoint).Execute(inputGeometry1, inputGeometry2, null, null);

                case (GeometricRelationshipType.Intersect):
                    var intersects = (aldeVio.OperatorIntersects)OperatorFactoryLocal.GetInstance().GetOperator(aldeVio.Operator.OperatorType.Intersects);
                    return ((aldeVio.OperatorSimpleRelation)intersects).Execute(inputGeometry1, inputGeometry2, null, null);

                case (GeometricRelationshipType.Overlap):
                    var overlaps = (aldeVio.OperatorOverlaps)OperatorFactoryLocal.GetInstance().GetOperator(aldeVio.Operator.OperatorType.Overlaps);
                    return ((aldeVio.OperatorSimpleRelation)overlaps).Execute(inputGeometry1, inputGeometry2, null, null);

                case (GeometricRelationshipType.Touch):
                    var touches = (aldeVio.OperatorTouches)OperatorFactoryLocal.GetInstance().GetOperator(aldeVio.Operator.OperatorType.Touches);
                    return ((aldeVio.OperatorSimpleRelation)touches).Execute(inputGeometry1, inputGeometry2, null, null);

                case (GeometricRelationshipType.Within):
                    var within = (aldeVio.OperatorWithin)OperatorFactoryLocal.GetInstance().GetOperator(aldeVio.Operator.OperatorType.Within);
                    return ((aldeVio.OperatorSimpleRelation)within).Execute(inputGeometry1, inputGeometry2, null, null);

                case (GeometricRelationshipType.Cross):
                    var crosses = (aldeVio.OperatorCrosses)OperatorFactoryLocal.GetInstance().GetOperator(aldeVio.Operator.OperatorType.Crosses);
                    return ((aldeVio.OperatorSimpleRelation)crosses).Execute(inputGeometry1, inputGeometry2, null, null);

                // Overlap has its own case above; any relationship without a case falls through to
                // the general Relate operator with the fixed string shown.
                default:
                    var relate = (aldeVio.OperatorRelate)OperatorFactoryLocal.GetInstance().GetOperator(aldeVio.Operator.OperatorType.Relate);
                    return relate.Execute(inputGeometry1, inputGeometry2, null, "*********", null);
            }
        }

        /// <summary>
        /// other is converted without a null check; an empty geometry on either side throws
        /// ArgumentException from ConvertGeometry.
        /// </summary>
        public double Distance(IGeometry other)
        {
            var compareTo = ((IGeometry)this).ConvertGeometry();
            var compareFrom = other.ConvertGeometry();

            var intersects = (aldeVio.OperatorIntersects)OperatorFactoryLocal.GetInstance().GetOperator(aldeVio.Operator.OperatorType.Intersects);
            // The geometries are tested for intersection first, and in that case the result is 0
            // without running the distance operator.
            if (((aldeVio.OperatorSimpleRelation)intersects).Execute(compareTo, compareFrom, null, null))
            {
                return 0;
            }

            var distance = (aldeVio.OperatorDistance)OperatorFactoryLocal.GetInstance().GetOperator(aldeVio.Operator.OperatorType.Distance);
            return distance.Execute(compareTo, compareFrom, null, null);
        }

        public abstract byte[] ExportToEsriShape();
        protected abstract void ImportFromEsriShape(BinaryReader br);

        public abstract void AddCoordinate(Coordinate coordinate);
        public abstract void AddCoordinates(CoordinateCollection coordinates);
        public abstract void InsertCoordinate(Coordinate coordinate);
        public abstract void InsertCoordinates(CoordinateCollection coordinates);
        public abstract void InsertCoordinateAfter(Coordinate coordinate);
        public abstract void InsertCoordinatesAfter(CoordinateCollection coordinates);

        /// <summary>
        /// The shape is exported in this geometry's own coordinates, then the spatial reference
        /// turns it into the WGS84 form.
        /// </summary>
        public byte[] ExportToWgs84EsriShape(SpatialReference spatialReference)
        {
            if (spatialReference == null)
            {
                throw new ArgumentNullException("spatialReference");
            }

            return spatialReference.ToWgs84EsriShape(ExportToEsriShape());
        }

        /// <summary>
        /// The type tag is only checked against the sixteen listed shape types; the reader, already
        /// past the tag, then goes to the subclass's reader.
        /// </summary>
        public void ImportFromEsriShape(byte[] byteArray)
        {
            if (byteArray == null || byteArray.Length == 0)
            {
                throw new ArgumentNullException("byteArray");
            }

            using (BinaryReader br = new BinaryReader(new MemoryStream(byteArray)))
            {
                var shapeType = (ShapeType)br.ReadInt32();
                switch (shapeType)
                {
                    case ShapeType.Point:
                    case ShapeType.PointZ:
                    case ShapeType.PointM:
                    case ShapeType.PointZM:
                    case ShapeType.Multipoint:
                    case ShapeType.MultipointZ:
                    case ShapeType.MultipointM:
                    case ShapeType.MultipointZM:
                    case ShapeType.Polyline:
                    case ShapeType.PolylineZ:
                    case ShapeType.PolylineM:
                    case ShapeType.PolylineZM:
                    case ShapeType.Polygon:
                    case ShapeType.PolygonZ:
                    case ShapeType.PolygonM:
                    case ShapeType.PolygonZM:
                        ImportFromEsriShape(br);
                        break;
                    default:
                        throw new InvalidOperationException(Resources.InvalidOperationException_UnsupportedShapeType);
                }
            }
        }

        /// <summary>
        /// Unwraps the point's coordinate and uses the coordinate overload; a null point throws
        /// before any output is reset.
        /// </summary>
        public bool GetNearestCoordinate(Point inputPoint, Coordinate nearestCoordinate, ref int partIndex, ref int segmentIndex, ref double squareDistanceFound)
        {
            if (inputPoint == null)
            {
                throw new ArgumentNullException("inputPoint");
            }
            return GetNearestCoordinate(inputPoint.Coordinate, nearestCoordinate, ref partIndex, ref segmentIndex, ref squareDistanceFound);
        }

        public bool GetNearestCoordinate(Coordinate targetCoordinate, Coordinate queryNearestCoordinate, ref int partIndex, ref int segmentIndex, ref double squareDistanceFound)
        {
            if (targetCoordinate == null)
            {
                throw new ArgumentNullException("targetCoordinate");
            }

            if (queryNearestCoordinate == null)
            {
                throw new ArgumentNullException("queryNearestCoordinate");
            }

            // Points and multipoints have no segments, so the search goes to the nearest-vertex
            // method and segmentIndex then receives a vertex index.
            if (GeometryType == GeometryType.Point || GeometryType == GeometryType.Multipoint)
            {
                return GetNearestVertex(targetCoordinate, queryNearestCoordinate, ref partIndex, ref segmentIndex, ref squareDistanceFound);
            }

            // The outputs are reset first, so after a false result the coordinate is empty, both
            // indexes are -1 and the distance is double.MaxValue.
            queryNearestCoordinate.SetEmpty();
            partIndex = -1;
            segmentIndex = -1;
            squareDistanceFound = double.MaxValue;

            if (_parts.Count <= 0)
            {
                return false;
            }

            var currentCoordinate = new Coordinate();
            int currentSegmentIndex = -1;
            double currentSquareDistanceFound = double.MaxValue;

            var partCount = _parts.Count;
            for (int i = 0; i < partCount; i++)
            {
                // Each part reports its own best match; a part's result replaces the current one
                // only when strictly closer, so on a tie the lower part index wins.
                if (_parts[i].GetNearestCoordinate(targetCoordinate, currentCoordinate, ref currentSegmentIndex, ref currentSquareDistanceFound)
                    && currentSquareDistanceFound < squareDistanceFound)
                {
                    queryNearestCoordinate.Assign(currentCoordinate);
                    partIndex = i;
                    segmentIndex = currentSegmentIndex;
                    squareDistanceFound = currentSquareDistanceFound;
                }
            }
            // Success is judged by whether any part set a segment index, not by the distance
            // found.
            return segmentIndex >= 0;
        }

        /// <summary>
        /// This Point overload returns nothing, so callers learn whether a vertex was found only
        /// from the index outputs, which are -1 when none was.
        /// </summary>
        public void GetNearestVertex(Point inputPoint, Coordinate nearestVertex, ref int partIndex, ref int vertexIndex, ref double squareDistanceFound)
        {
            if (inputPoint == null)
            {
                throw new ArgumentNullException("inputPoint");
            }
            GetNearestVertex(inputPoint.Coordinate, nearestVertex, ref partIndex, ref vertexIndex, ref squareDistanceFound);
        }

        public bool GetNearestVertex(Coordinate inputCoordinate, Coordinate nearestVertex, ref int partIndex, ref int vertexIndex, ref double squareDistanceFound)
        {
            if (inputCoordinate == null)
            {
                throw new ArgumentNullException("inputCoordinate");
            }

            if (nearestVertex == null)
            {
                throw new ArgumentNullException("nearestVertex");
            }

            // The outputs are reset before the search, so they read as not found (-1 indexes,
            // double.MaxValue) when there are no parts or no part finds a vertex.
            nearestVertex.SetEmpty();

            partIndex = -1;
            vertexIndex = -1;
            squareDistanceFound = double.MaxValue;

            if (_parts.Count <= 0)
            {
                return false;
            }

            var resultCoordinate = new Coordinate();
            int resultPartIndex = -1;
            double resultDistance = 0;

            var partCount = _parts.Count;

            // The loop ends early once a distance of 0 is recorded: with a vertex exactly on the
            // query point no later part can be strictly closer.
            for (int i = 0; i < partCount && squareDistanceFound > 0; i++)
            {
                if (_parts[i].GetNearestVertex(inputCoordinate, resultCoordinate, ref resultPartIndex, ref resultDistance))
                {
                    // Strict less-than keeps the first part found at the best distance; for
                    // example squared distances 4, 0 and 0 in parts 0 to 2 give part 1 and stop
                    // the loop.
                    if (resultDistance < squareDistanceFound)
                    {
                        partIndex = i;
                        vertexIndex = resultPartIndex;
                        nearestVertex.Assign(resultCoordinate);
                        squareDistanceFound = resultDistance;
                    }
                }
            }
            return vertexIndex >= 0;
        }

        /// <summary>
        /// The integer search distance is widened to double for the coordinate overload.
        /// </summary>
        public Coordinate[] GetNearestVertices(Point point, int searchDistance)
        {
            if (point == null)
            {
                throw new ArgumentNullException("point");
            }
            return GetNearestVertices(point.Coordinate, searchDistance);
        }

        /// <summary>
        /// Returns null when there are no parts, but an empty array when parts exist and no vertex
        /// is in range.
        /// </summary>
        public Coordinate[] GetNearestVertices(Coordinate queryCoordinate, double searchDistance)
        {
            if (queryCoordinate == null)
            {
                throw new ArgumentNullException("queryCoordinate");
            }

            if (_parts.Count <= 0)
            {
                return null;
            }

            // The SortedList is keyed by squared distance, so the values come out nearest first.
            var candidateVertices = new SortedList();
            // Distances are compared squared so no square root is needed; a search distance of 2
            // gives a limit of 4.
            double squaredSearchDistance = searchDistance * searchDistance;
            foreach (var part in _parts)
            {
                int count = part.Count;
                for (int i = 0; i < count; i++)
                {
                    var vertex = part[i];
                    var distance = queryCoordinate.SquareDistance(vertex);
                    // The limit is strict and distances are keys, so a vertex exactly at the
                    // search distance is left out, and a vertex at the same squared distance as
                    // one already kept is skipped; with limit 4, vertices at 1, 1 and 4 give one
                    // result.
                    if (distance < squaredSearchDistance && !candidateVertices.Contains(distance))
                    {
                        candidateVertices.Add(distance, vertex.Clone());
                    }
                }
            }

            // Copies the sorted values into a typed array in ascending distance order.
            var vertices = new Coordinate[candidateVertices.Count];
            {
                var valueList = candidateVertices.GetValueList();
                int length = candidateVertices.Count;
                for (int i = 0; i < length; i++)
                {
                    vertices[i] = valueList[i] as Coordinate;
                }
            }
            return vertices;
        }

        /// <summary>
        /// A zero or negative distance throws, and an empty geometry throws before the buffer
        /// operator runs.
        /// </summary>
        public Polygon BufferGeometry(double distance)
        {
            if (distance <= 0)
            {
                throw new ArgumentException("Invalid Distance");
            }

            var geom = ((IGeometry)this).ConvertGeometry();

            if (geom.IsEmpty())
            {
                throw new ArgumentException("Empty Geometry");
            }

            var geometryOperator = (OperatorBuffer)OperatorFactoryLocal.GetInstance().GetOperator(Operator.OperatorType.Buffer);
            // The buffer result is read as an aldeVio polygon whose paths become the rings of the
            // returned Polygon.
            var borgPolygon = geometryOperator.Execute(geom, null, distance, null) as aldeVio.Polygon;
            var pathCount = borgPolygon.GetPathCount();

            var result = new Polygon();
            var tempParts = new CoordinateCollection();
            for (var partIndex = 0; partIndex < pathCount; partIndex++)
            {
                // One collection is reused for every path and cleared before each ring is filled.
                tempParts.Clear();
                // A path covers GetPathStart up to but not including GetPathEnd, so each ring gets
                // exactly that path's points, as x and y only.
                for (int ptIndex = borgPolygon.GetPathStart(partIndex); ptIndex < borgPolygon.GetPathEnd(partIndex); ptIndex++)
                {
                    var geomPoint = borgPolygon.GetXY(ptIndex);
                    tempParts.Add(new Coordinate(geomPoint.x, geomPoint.y));
                }
                result.AddPart(tempParts);
            }
            return result;
        }

        /// <summary>
        /// Keeps the editing cursor pointing at data that still exists before telling listeners of
        /// the change.
        /// </summary>
        protected virtual void OnGeometryChanged(GeometryChangedEventArgs e)
        {
            switch (e.GeometryChangedType)
            {
                // Deleting the current part clears both indexes; NewPartIndex carries the index of
                // the part that changed.
                case GeometryChangedType.PartDeleted:
                    if (e.NewPartIndex == CurrentPartIndex)
                    {
                        CurrentPartIndex = -1;
                        CurrentCoordinateIndex = -1;
                    }
                    break;
                // After a reset or reversal the part is still current but its vertex order is no
                // longer the same, so only the coordinate index is cleared.
                case GeometryChangedType.PartReset:
                case GeometryChangedType.PartReversed:
                    if (e.NewPartIndex == CurrentPartIndex)
                    {
                        CurrentCoordinateIndex = -1;
                    }
                    break;
                // Deleting the current coordinate moves the cursor back by one, so deleting vertex
                // 3 leaves vertex 2 current, and deleting vertex 0 leaves -1.
                case GeometryChangedType.CoordinateDeleted:
                    if (e.NewPartIndex == CurrentPartIndex && e.NewVertexIndex == CurrentCoordinateIndex)
                    {
                        CurrentCoordinateIndex--;
                    }
                    break;
                case GeometryChangedType.Cleared:
                    CurrentPartIndex = -1;
                    CurrentCoordinateIndex = -1;
                    break;
            }

            // The cursor changes above run even with events muted; only the GeometryChanged
            // notification is skipped.
            if (GeometryChanged == null || !_raiseEvents)
            {
                return;
            }
            GeometryChanged(this, e);
        }

        /// <summary>
        /// Gives the vertex count of each part in part order; read with GetXYArray, which lays the
        /// same vertices out flat in the same order.
        /// </summary>
        internal virtual int[] GetPartCounts()
        {
            var count = _parts.Count;
            var partCounts = new int[count];
            for (var i = 0; i < count; i++)
            {
                partCounts[i] = _parts[i].Count;
            }
            return partCounts;
        }

        /// <summary>
        /// The first pass sizes the array at two doubles per coordinate; parts with 2 and 3
        /// coordinates give 10 values, x0, y0, x1, y1 and on.
        /// </summary>
        internal double[] GetXYArray()
        {
            var pCount = _parts.Count;
            var totalCoordinateCount = 0;
            for (var i = 0; i < pCount; i++)
            {
                totalCoordinateCount += _parts[i].Count;
            }

            var result = new double[totalCoordinateCount * 2];
            var index = 0;
            for (var i = 0; i < pCount; i++)
            {
                var part = _parts[i];
                foreach (var coordinate in part)
                {
                    result[index++] = coordinate.X;
                    result[index++] = coordinate.Y;
                }
            }
            return result;
        }

        /// <summary>
        /// Returns the geometry parts
        /// </summary>
        public virtual IList<CoordinateCollection> Parts
        {
            get  {return _parts;}
        }

        /// <summary>
        /// Gets or sets the current part
        /// </summary>
        public virtual int CurrentPartIndex
        {
            get
            {
                return _currentPartIndex;
            }

            set
            {
                if (_currentPartIndex == value)
                {
                    return;
                }

                if (value < -1 || value > Parts.Count - 1)
                {
                    throw new ArgumentOutOfRangeException("value");
                }
                // The part index is stored before the coordinate index is reset, so the coordinate
                // setter checks against the new part; -1 always passes that check.
                _currentPartIndex = value;
                CurrentCoordinateIndex = -1;
                // If the coordinate index was not already -1, CurrentCoordinateIndexChanged is
                // raised before CurrentPartIndexChanged.
                OnCurrentPartChanged();
            }
        }

        private void OnCurrentPartChanged()
        {
            if (!_raiseEvents)
            {
                return;
            }

            if (CurrentPartIndexChanged != null)
            {
                CurrentPartIndexChanged(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Gets the current part
        /// </summary>
        public CoordinateCollection CurrentPart
        {
            get
            {
                if (CurrentPartIndex < 0)
                {
                    return null;
                }
                return Parts[CurrentPartIndex];
            }
        }

        /// <summary>
        /// Gets or sets the current coordinate index
        /// </summary>
        public virtual int CurrentCoordinateIndex
        {
            get { return _currentCoordinateIndex; }

            set
            {
                if (_currentCoordinateIndex == value)
                {
                    return;
                }

                if (CurrentPartIndex < 0)
                {
                    _currentCoordinateIndex = -1;
                    OnCurrentCoordinateChanged();
                    return;
                }

                if (value < -1 || value > CurrentPart.Count - 1)
                {
                    throw new ArgumentOutOfRangeException("value");
                }
                _currentCoordinateIndex = value;
                OnCurrentCoordinateChanged();
            }
        }

        /// <summary>
        /// Gets the current coordinate
        /// </summary>
        public virtual Coordinate CurrentCoordinate
        {
            get
            {
                if (CurrentCoordinateIndex < 0 || CurrentPartIndex < 0)
                {
                    return null;
                }
                return Parts[CurrentPartIndex][CurrentCoordinateIndex];
            }
        }

        internal void OnCurrentCoordinateChanged()
        {
            if (!_raiseEvents)
            {
                return;
            }

            if (CurrentCoordinateIndexChanged != null)
            {
                CurrentCoordinateIndexChanged(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Deletes the current coordinate
        /// </summary>
        public virtual void DeleteCurrentCoordinate()
        {
            if (CurrentPartIndex < 0 || CurrentCoordinateIndex < 0)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_InvalidGeometryConstructionState);
            }
            CurrentPart.RemoveAt(CurrentCoordinateIndex);
        }

        /// <summary>
        ///  Moves the current coordinate to provided location
        /// </summary>
        /// <param name="coordinate"></param>
        public virtual void MoveCurrentCoordinate(Coordinate coordinate)
        {
            if (coordinate == null)
            {
                throw new ArgumentNullException("coordinate");
            }
            if (CurrentPartIndex < 0 || CurrentCoordinateIndex < 0)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_InvalidGeometryConstructionState);
            }
            CurrentPart[CurrentCoordinateIndex] = coordinate;
        }

        /// <summary>
        /// Returns null
        /// </summary>
        /// <returns></returns>
        public XmlSchema GetSchema()
        {
            return null;
        }

        /// <summary>
        /// Reads the geometry from its serialized form
        /// </summary>
        /// <param name="reader"></param>
        public virtual void ReadXml(XmlReader reader)
        {
            if (reader == null)
            {
                throw new ArgumentNullException("reader");
            }

            if (reader.IsEmptyElement)
            {
                reader.Read();
                return;
            }
            reader.MoveToContent();

            if (reader.NodeType != XmlNodeType.Element)
            {
                return;
            }

            // Steps into the wrapper; if the first child is not Bytes the method returns without
            // clearing or importing.
            if (!reader.Read())
            {
                return;
            }

            if (reader.LocalName != "Bytes")
            {
                return;
            }
            // Clear runs only once a Bytes element is found, so the import starts from an empty
            // geometry.
            Clear();

            var buffer = reader.ReadElementContentAs(typeof(byte[]), null) as byte[];
            ImportFromEsriShape(buffer);
            // Consumes the wrapper's end tag so the reader is left on the node after this
            // geometry.
            if (reader.NodeType == XmlNodeType.EndElement)
            {
                reader.Read();
            }
        }

        /// <summary>
        /// Writes the geometry to its serialized form
        /// </summary>
        /// <param name="writer"></param>
        public void WriteXml(XmlWriter writer)
        {
            if (writer == null)
            {
                throw new ArgumentNullException("writer");
            }
            writer.WriteStartElement("Bytes");
            var buffer = ExportToEsriShape();
            writer.WriteBase64(buffer, 0, buffer.Length);
            writer.WriteEndElement();
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        aldeVio.Geometry IGeometry.ConvertGeometry()
        {
            if(IsEmpty)
            {
                throw new ArgumentException("Empty Geometry");
            }

            switch(GeometryType)
            {
                case GeometryType.Point:
                    var point = new aldeVio.Point();
                    var esriPoint = this as Point;
                    Coordinate pointLocation = esriPoint.Coordinate;
                    point.SetXY(pointLocation.X, pointLocation.Y);
                    return (aldeVio.Geometry)point;

                case GeometryType.Multipoint:
                    var multiPoints = this as Multipoint;
                    CoordinateCollection mPlocs = multiPoints.Coordinates;

                    MultiPoint _multiPoints = new MultiPoint();

                    foreach (Coordinate coord in mPlocs)
                    {
                        _multiPoints.Add(coord.X, coord.Y);
                    }

                    return (aldeVio.Geometry)_multiPoints;

                case GeometryType.Polyline:
                    aldeVio.Polyline _polyline = new aldeVio.Polyline();

                    // Each part opens a new path at its first coordinate and draws lines to the
                    // rest, so parts stay separate paths; only X and Y are carried over.
                    foreach (CoordinateCollection part in Parts)
                    {
                        _polyline.StartPath(part[0].X, part[0].Y);
                        for (int i = 1; i < part.Count; i++ )
                        {
                            _polyline.LineTo(part[i].X, part[i].Y);
                        }
                    }

                    return (aldeVio.Geometry)_polyline;

                case GeometryType.Polygon:
                    aldeVio.Polygon _polygon = new aldeVio.Polygon();

                    // Rings are passed as paths in part order in the same way as polyline parts.
                    foreach (CoordinateCollection ring in Parts)
                    {
                        _polygon.StartPath(ring[0].X, ring[0].Y);
                        for (int i = 1; i < ring.Count; i++)
                        {
                            _polygon.LineTo(ring[i].X, ring[i].Y);
                        }
                    }

                    return (aldeVio.Geometry)_polygon;

                // The envelope case is built from Extent rather than from the parts directly.
                case GeometryType.Envelope:
                    aldeVio.Envelope _envelope = new aldeVio.Envelope();
                    ESRI.ArcGIS.Mobile.Geometries.Envelope env = Extent;
                    _envelope.SetCoords(env.XMin, env.YMin, env.XMax, env.YMax);
                    return (aldeVio.Geometry)_envelope;
            }

            // Reached only for a geometry type with no case above.
            return null;

        }

    }

}
