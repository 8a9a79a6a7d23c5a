/*
 * Implements many of the operators on NetTopologySuite. Each converts its inputs with
 * NtsBridge.ToNts, mostly repairs them with GeometryFixer, runs the NTS operation and converts
 * back with NtsBridge.FromNts at a chosen dimension. Per-geometry cursors either wrap Execute in
 * FunctionGeometryCursor or subclass GeometryCursor to read one input per Next call. The union
 * cursor drains all inputs on its first call, and the buffer cursor overload buffers every input
 * before returning. Geodetic length does not use NTS: it projects to the geographic system and
 * sums ellipsoid distances per segment. Geodetic area hands the work to GeodeticAreaCalculator.
 */
using System;
using System.Collections.Generic;
using NetTopologySuite.Densify;
using NetTopologySuite.Geometries.Utilities;
using NetTopologySuite.Operation.Buffer;
using NetTopologySuite.Operation.Polygonize;
using N = NetTopologySuite.Geometries;

namespace aldeVio
{
    /// <summary>
    /// Makes a geometry topologically simple: polygons get non-overlapping rings, outer rings
    /// clockwise and holes counterclockwise; lines and multipoints lose repeated vertices.
    /// </summary>
    class OperatorSimplifyLocal : OperatorSimplify
    {
        internal OperatorSimplifyLocal(OperatorFactory engine) : base(engine) { }

        /// <summary>
        /// Null throws invalid_argument. Other input is repaired by GeometryFixer and converted
        /// back at the input's dimension.
        /// </summary>
        public override Geometry Execute(Geometry geom, SpatialReference sr, bool bForceSimplify, ProgressTracker progressTracker)
        {
            if (geom == null)
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            Geometry.GeometryType type = geom.GetGeometryType();
            // Empty geometries, points, envelopes and single segments are returned as the same
            // instance, unconverted.
            if (geom.IsEmpty() || type == Geometry.GeometryType.enumPoint || type == Geometry.GeometryType.enumEnvelope || Geometry.IsSegment(type))
                return geom;
            N.Geometry fixedGeom = GeometryFixer.Fix(NtsBridge.ToNts(geom));
            // Merges coincident points; for example (1,1), (1,1), (2,2) comes back as two points.
            if (type == Geometry.GeometryType.enumMultiPoint)
                fixedGeom = fixedGeom.Union();
            // Converts back at the input's dimension, so the result is built as the same kind of
            // geometry the caller passed in.
            return NtsBridge.FromNts(fixedGeom, geom.GetDimension());
        }

        public override GeometryCursor Execute(GeometryCursor geoms, SpatialReference sr, bool bForceSimplify, ProgressTracker progressTracker)
        {
            // Lazy: each input is simplified only when the returned cursor's Next reaches it.
            return new FunctionGeometryCursor(geoms, g => Execute(g, sr, bForceSimplify, progressTracker));
        }
    }

    /// <summary>
    /// One-shot cursor that merges every input into a single geometry; sr and progressTracker are
    /// not kept.
    /// </summary>
    class OperatorUnionCursor : GeometryCursor
    {
        GeometryCursor m_inputs;
        /// <summary>
        /// Set by the first Next; every later call returns null, so the cursor yields at most one
        /// geometry.
        /// </summary>
        bool m_done;

        public OperatorUnionCursor(GeometryCursor inputGeometries, SpatialReference sr, ProgressTracker progressTracker)
        {
            m_inputs = inputGeometries;
        }

        /// <summary>
        /// Returns one geometry, the union of all inputs, of the highest input dimension.
        /// </summary>
        public override Geometry Next()
        {
            if (m_done)
                return null;
            m_done = true;
            List<N.Geometry> parts = new List<N.Geometry>();
            int dim = -1;
            // Drains the whole input cursor on the first call before any result is produced.
            for (Geometry g = m_inputs.Next(); g != null; g = m_inputs.Next())
            {
                if (g.IsEmpty())
                    continue;
                // The output dimension is the largest seen; a point (0) with a polygon (2) gives
                // 2.
                dim = Math.Max(dim, g.GetDimension());
                parts.Add(GeometryFixer.Fix(NtsBridge.ToNts(g)));
            }
            // No non-empty input, including an empty cursor, yields null, which also ends the
            // cursor.
            if (dim < 0)
                return null;
            // Merges all repaired parts in one pass instead of folding them pairwise.
            N.Geometry union = NetTopologySuite.Operation.Union.UnaryUnionOp.Union(parts);
            return NtsBridge.FromNts(union, dim);
        }

        /// <summary>
        /// Constant 0 because the single output is built from all the inputs.
        /// </summary>
        public override int GetGeometryID()
        {
            return 0;
        }
    }

    class OperatorDifferenceLocal : OperatorDifference
    {
        internal OperatorDifferenceLocal(OperatorFactory engine) : base(engine) { }

        /// <summary>
        /// Repairs both sides, subtracts and converts back at the input's dimension. Null on either
        /// side throws invalid_argument.
        /// </summary>
        public override Geometry Execute(Geometry inputGeometry, Geometry subtractor, SpatialReference sr, ProgressTracker progressTracker)
        {
            if (inputGeometry == null || subtractor == null)
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            // Nothing is removed when either side is empty, so the input instance itself is
            // returned.
            if (inputGeometry.IsEmpty() || subtractor.IsEmpty())
                return inputGeometry;
            N.Geometry result = GeometryFixer.Fix(NtsBridge.ToNts(inputGeometry)).Difference(GeometryFixer.Fix(NtsBridge.ToNts(subtractor)));
            return NtsBridge.FromNts(result, inputGeometry.GetDimension());
        }

        public override GeometryCursor Execute(GeometryCursor inputGeometries, GeometryCursor subtractor, SpatialReference sr, ProgressTracker progressTracker)
        {
            // Reads the subtractor cursor once, before any input is processed, and applies only
            // that first geometry to every input. If the cursor yields nothing, right is null and
            // each Execute throws invalid_argument.
            Geometry right = subtractor.Next();
            return new FunctionGeometryCursor(inputGeometries, g => Execute(g, right, sr, progressTracker));
        }
    }

    /// <summary>
    /// Pairs each input geometry with a single right-hand geometry, taken from the second cursor,
    /// and yields one symmetric difference per input.
    /// </summary>
    class OperatorSymmetricDifferenceCursor : GeometryCursor
    {
        GeometryCursor m_inputs;
        GeometryCursor m_right;
        Geometry m_rightGeom;

        public OperatorSymmetricDifferenceCursor(GeometryCursor inputGeometries, GeometryCursor rightGeometry, SpatialReference sr, ProgressTracker progressTracker)
        {
            m_inputs = inputGeometries;
            m_right = rightGeometry;
        }

        public override Geometry Next()
        {
            // The right-hand geometry is fetched on the first Next and reused for all later
            // inputs.
            if (m_rightGeom == null)
                m_rightGeom = m_right.Next();
            Geometry g = m_inputs.Next();
            if (g == null)
                return null;
            N.Geometry result = GeometryFixer.Fix(NtsBridge.ToNts(g)).SymmetricDifference(GeometryFixer.Fix(NtsBridge.ToNts(m_rightGeom)));
            // Converts at the larger of the two dimensions, so a line against a polygon is rebuilt
            // as an area.
            return NtsBridge.FromNts(result, Math.Max(g.GetDimension(), m_rightGeom.GetDimension()));
        }

        public override int GetGeometryID()
        {
            // Reports the ID of the input most recently read, keeping results matched to their
            // sources.
            return m_inputs.GetGeometryID();
        }
    }

    /// <summary>
    /// Cuts a polyline or polygon with a polyline. Each piece comes out as its own geometry; a
    /// cutter that does not split the cuttee gives no result.
    /// </summary>
    class OperatorCutLocal : OperatorCut
    {
        internal OperatorCutLocal(OperatorFactory engine) : base(engine) { }

        /// <summary>
        /// Null arguments throw invalid_argument. An empty cuttee or cutter gives an empty cursor.
        /// </summary>
        public override GeometryCursor Execute(bool bConsiderTouch, Geometry cuttee, Polyline cutter, SpatialReference sr, ProgressTracker progressTracker)
        {
            if (cuttee == null || cutter == null)
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            List<Geometry> pieces = new List<Geometry>();
            if (!cuttee.IsEmpty() && !cutter.IsEmpty())
            {
                N.Geometry a = GeometryFixer.Fix(NtsBridge.ToNts(cuttee));
                // The cutter is converted without repair; only the cuttee goes through
                // GeometryFixer.
                N.Geometry c = NtsBridge.ToNts(cutter);
                List<N.Geometry> parts = new List<N.Geometry>();
                if (cuttee.GetDimension() == 2)
                {
                    Polygonizer polygonizer = new Polygonizer();
                    // Unioning the outline with the cutter nodes them at every crossing; the
                    // polygonizer then builds every closed face the combined lines enclose.
                    polygonizer.Add(a.Boundary.Union(c));
                    // Keeps a face only if its interior point lies inside the cuttee, dropping
                    // faces that fall in holes or outside the shape.
                    foreach (N.Geometry face in polygonizer.GetPolygons())
                        if (a.Contains(face.InteriorPoint))
                            parts.Add(face);
                }
                else if (cuttee.GetDimension() == 1)
                {
                    // Subtracting the cutter and adding back the shared stretches splits the line
                    // at each crossing.
                    N.Geometry noded = a.Difference(c).Union(a.Intersection(c));
                    for (int i = 0; i < noded.NumGeometries; i++)
                        if (noded.GetGeometryN(i) is N.LineString)
                            parts.Add(noded.GetGeometryN(i));
                }
                // One piece means the cutter did not split the cuttee. A line crossed once yields
                // two pieces and is returned, but an uncut line yields one piece and the cursor
                // stays empty.
                if (parts.Count > 1)
                    foreach (N.Geometry part in parts)
                        pieces.Add(NtsBridge.FromNts(part, cuttee.GetDimension()));
            }
            return new SimpleGeometryCursor(pieces);
        }
    }

    class OperatorBufferLocal : OperatorBuffer
    {
        internal OperatorBufferLocal(OperatorFactory engine) : base(engine) { }

        /// <summary>
        /// Null throws invalid_argument. The result is always converted as an area, whatever the
        /// input's dimension.
        /// </summary>
        public override Geometry Execute(Geometry inputGeometry, SpatialReference sr, double distance, ProgressTracker progressTracker)
        {
            if (inputGeometry == null)
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            // An empty input gives a new empty polygon rather than the input itself.
            if (inputGeometry.IsEmpty())
                return new Polygon();
            return NtsBridge.FromNts(GeometryFixer.Fix(NtsBridge.ToNts(inputGeometry)).Buffer(distance), 2);
        }

        public override GeometryCursor Execute(GeometryCursor inputGeometries, SpatialReference sr, double[] distances, bool bUnion, ProgressTracker progressTracker)
        {
            List<Geometry> results = new List<Geometry>();
            int i = 0;
            // A distance is taken per input, and the last one is reused once the array runs out.
            // With distances {1, 5} and four inputs, the distances used are 1, 5, 5, 5. The array
            // needs at least one value if the cursor yields any geometry.
            for (Geometry g = inputGeometries.Next(); g != null; g = inputGeometries.Next(), i++)
                results.Add(Execute(g, sr, distances[Math.Min(i, distances.Length - 1)], progressTracker));
            // With bUnion, all buffers are merged into one geometry by OperatorUnionCursor;
            // otherwise each buffer is returned separately.
            if (bUnion && results.Count > 0)
                return new OperatorUnionCursor(new SimpleGeometryCursor(results), sr, progressTracker);
            return new SimpleGeometryCursor(results);
        }
    }

    class OperatorDistanceLocal : OperatorDistance
    {
        internal OperatorDistanceLocal(OperatorFactory engine) : base(engine) { }

        /// <summary>
        /// Distance in the geometries' own coordinate units; either side empty returns NaN. Null
        /// throws invalid_argument.
        /// </summary>
        public override double Execute(Geometry geom1, Geometry geom2, SpatialReference sr, ProgressTracker progressTracker)
        {
            if (geom1 == null || geom2 == null)
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            if (geom1.IsEmpty() || geom2.IsEmpty())
                return double.NaN;
            return NtsBridge.ToNts(geom1).Distance(NtsBridge.ToNts(geom2));
        }
    }

    class OperatorDensifyByLengthLocal : OperatorDensifyByLength
    {
        internal OperatorDensifyByLengthLocal(OperatorFactory engine) : base(engine) { }

        public override Geometry Execute(Geometry inputGeometry, double maxLength, ProgressTracker progressTracker)
        {
            // Written as !(maxLength > 0) so that zero, negative values and NaN are all rejected.
            if (inputGeometry == null || !(maxLength > 0))
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            // Points and multipoints have no segments to split, so they come back unchanged.
            if (inputGeometry.IsEmpty() || inputGeometry.GetDimension() == 0)
                return inputGeometry;
            // Splits each segment into equal parts no longer than maxLength. A segment of length
            // 10 with maxLength 3 becomes 4 parts of 2.5.
            return NtsBridge.FromNts(Densifier.Densify(NtsBridge.ToNts(inputGeometry), maxLength), inputGeometry.GetDimension());
        }

        public override GeometryCursor Execute(GeometryCursor inputGeometries, double maxLength, ProgressTracker progressTracker)
        {
            // Lazy: each input is densified only when the returned cursor's Next reaches it.
            return new FunctionGeometryCursor(inputGeometries, g => Execute(g, maxLength, progressTracker));
        }
    }

    /// <summary>
    /// A point inside an area, on a line, or among the points, suited to place a label.
    /// </summary>
    class OperatorLabelPointCursor : GeometryCursor
    {
        GeometryCursor m_inputs;

        public OperatorLabelPointCursor(GeometryCursor geoms, ProgressTracker progressTracker)
        {
            m_inputs = geoms;
        }

        /// <summary>
        /// Yields one label point per input, in input order.
        /// </summary>
        public override Geometry Next()
        {
            Geometry g = m_inputs.Next();
            if (g == null)
                return null;
            // Returns an empty Point instead of null for an empty input, because null would end
            // the cursor early.
            if (g.IsEmpty())
                return new Point();
            // A point is its own label point and is returned as the same instance.
            if (g.GetGeometryType() == Geometry.GeometryType.enumPoint)
                return g;
            N.Point p = GeometryFixer.Fix(NtsBridge.ToNts(g)).InteriorPoint;
            // Only X and Y are copied into the new point.
            return p.IsEmpty ? new Point() : new Point(p.X, p.Y);
        }

        public override int GetGeometryID()
        {
            return m_inputs.GetGeometryID();
        }
    }

    /// <summary>
    /// Offsets each input as it is read; sr, flattenError and progressTracker are not kept.
    /// </summary>
    class OperatorOffsetCursor : GeometryCursor
    {
        GeometryCursor m_inputs;
        double m_distance;
        OperatorOffset.JoinType m_joins;
        double m_bevelRatio;

        public OperatorOffsetCursor(GeometryCursor inputGeometries, SpatialReference sr, double distance, OperatorOffset.JoinType joins, double bevelRatio, double flattenError, ProgressTracker progressTracker)
        {
            m_inputs = inputGeometries;
            m_distance = distance;
            m_joins = joins;
            m_bevelRatio = bevelRatio;
        }

        /// <summary>
        /// A positive distance offsets to the right of a line's direction, a negative one to the
        /// left; an area's rings are offset outward for positive distances.
        /// </summary>
        public override Geometry Next()
        {
            Geometry g = m_inputs.Next();
            if (g == null)
                return null;
            // Empty geometries and points are returned unchanged.
            if (g.IsEmpty() || g.GetDimension() == 0)
                return g;
            BufferParameters parameters = new BufferParameters();
            // Only Round and Miter map to their own styles; Bevel and Square both become bevel
            // joins.
            parameters.JoinStyle = m_joins == OperatorOffset.JoinType.Round ? JoinStyle.Round : (m_joins == OperatorOffset.JoinType.Miter ? JoinStyle.Mitre : JoinStyle.Bevel);
            // A ratio of zero or less leaves the NTS default mitre limit in place.
            if (m_bevelRatio > 0)
                parameters.MitreLimit = m_bevelRatio;
            N.Geometry input = NtsBridge.ToNts(g);
            // Areas are offset by buffering the whole geometry with the distance.
            if (g.GetDimension() == 2)
                return NtsBridge.FromNts(input.Buffer(m_distance, parameters), 2);
            List<N.Geometry> lines = new List<N.Geometry>();
            // Lines are offset one part at a time, and the distance is negated before it reaches
            // OffsetCurve.GetCurve: a distance of 2 is passed as -2.
            for (int i = 0; i < input.NumGeometries; i++)
                lines.Add(NetTopologySuite.Operation.Buffer.OffsetCurve.GetCurve(input.GetGeometryN(i), -m_distance, parameters.QuadrantSegments, parameters.JoinStyle, parameters.MitreLimit));
            // BuildGeometry picks the collection type, so a single part stays a line string and
            // several become a multi-line.
            return NtsBridge.FromNts(input.Factory.BuildGeometry(lines), 1);
        }

        public override int GetGeometryID()
        {
            return m_inputs.GetGeometryID();
        }
    }

    /// <summary>
    /// Length along the ellipsoid of the input's segments, in meters. Projected input is taken to
    /// its geographic system first.
    /// </summary>
    class OperatorGeodeticLengthLocal : OperatorGeodeticLength
    {
        internal OperatorGeodeticLengthLocal(OperatorFactory engine) : base(engine) { }

        /// <summary>
        /// A null geometry or spatial reference throws invalid_argument, as does a Local or Invalid
        /// coordinate system.
        /// </summary>
        public override double Execute(Geometry geom, SpatialReference sr, GeodeticCurve.Type curveType, ProgressTracker progressTracker)
        {
            if (geom == null || sr == null || sr.GetCoordinateSystemType() == SpatialReference.CSType.Local || sr.GetCoordinateSystemType() == SpatialReference.CSType.Invalid)
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            // Points, multipoints and empty geometries have no length and give 0.
            if (geom.IsEmpty() || geom.GetDimension() < 1)
                return 0;
            MultiPath mp;
            if (geom.GetGeometryType() == Geometry.GeometryType.enumEnvelope)
            {
                mp = new Polygon();
                // An envelope becomes a polygon ring, so its perimeter is what gets measured.
                mp.AddEnvelope((Envelope)geom, false);
            }
            else if (Geometry.IsSegment(geom.GetGeometryType()))
            {
                mp = new Polyline();
                // A lone segment becomes a one-segment polyline so the same iterator loop can
                // handle it.
                mp.AddSegment((Segment)geom, true);
            }
            else
                mp = (MultiPath)geom;

            SpatialReferenceImpl gcs = (SpatialReferenceImpl)sr.GetGCS();
            // Projected coordinates are converted to the geographic system first, because the
            // per-segment distance below works on geographic coordinates.
            if (sr.GetCoordinateSystemType() == SpatialReference.CSType.Projected)
            {
                OperatorProject project = (OperatorProject)OperatorFactoryLocal.GetInstance().GetOperator(Operator.OperatorType.Project);
                mp = (MultiPath)project.Execute(mp, ProjectionTransformation.CreateEx(sr, gcs, null), progressTracker);
            }
            // The spheroid comes from the geographic system's datum.
            ESRI.ArcGIS.PE.PeSpheroid spheroid = ((ESRI.ArcGIS.PE.PeGeogcs)gcs.m_peCoordSysVal.m_peCoordSys).getDatum().getSpheroid();
            double f = spheroid.getFlattening();
            double a = spheroid.getAxis();
            // Squared eccentricity from the flattening, 2f - f²: f = 0.5 gives 1.5 × 0.5 = 0.75,
            // and f = 0 (a sphere) gives 0.
            double e2 = (2.0 - f) * f;
            // Converts each coordinate from the geographic system's unit to the base unit before
            // it is passed to geodetic_distance.
            double rpu = gcs.GetUnit().GetUnitToBaseFactor();
            ESRI.ArcGIS.PE.PeDouble distance = new ESRI.ArcGIS.PE.PeDouble();
            double length = 0;
            MultiPath.SegmentIterator it = mp.QuerySegmentIterator();
            while (it.NextPath())
            {
                while (it.HasNextSegment())
                {
                    Segment seg = it.NextSegment();
                    // Each segment is measured endpoint to endpoint along the requested curve
                    // type; the result is written into distance.val and added to the running
                    // total.
                    ESRI.ArcGIS.PE.PeLineType.geodetic_distance(a, e2, seg.GetStartX() * rpu, seg.GetStartY() * rpu, seg.GetEndX() * rpu, seg.GetEndY() * rpu, distance, null, null, (int)curveType);
                    length += distance.val;
                }
                // Progress is checked once per path; a false return throws user_canceled and the
                // partial length is discarded.
                if (progressTracker != null && !progressTracker.Progress(-1, -1))
                    throw new GeometryException(GeometryException.Reason.user_canceled);
            }
            return length;
        }
    }

    class OperatorGeodeticAreaLocal : OperatorGeodeticArea
    {
        internal OperatorGeodeticAreaLocal(OperatorFactory engine) : base(engine) { }

        /// <summary>
        /// Checks the arguments the same way as geodetic length, then hands the whole computation
        /// to GeodeticAreaCalculator.
        /// </summary>
        public override double Execute(Geometry geom, SpatialReference sr, GeodeticCurve.Type curveType, ProgressTracker progressTracker)
        {
            if (geom == null || sr == null || sr.GetCoordinateSystemType() == SpatialReference.CSType.Local || sr.GetCoordinateSystemType() == SpatialReference.CSType.Invalid)
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            return new GeodeticAreaCalculator(sr, curveType, progressTracker).Calculate(geom);
        }
    }
}
