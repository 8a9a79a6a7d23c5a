/*
 * Measures the geodetic length of lines and polygon boundaries as they run in a given spatial
 * reference. A segment that is straight in that reference's coordinates is sampled point by point
 * on the spheroid. The cursor Execute turns each input into a multipath and calls
 * _ExecuteShapePreservingLength. That method clips the path to the reference's valid area, then
 * reruns _ExecuteIterativeApproach with more forced splits until two results agree.
 * _ExecuteIterativeApproach halves each segment by its planar position, converts the samples to
 * geographic coordinates and sums geodetic distances, keeping its work on fixed-size arrays used
 * as a stack.
 */
using System;
using System.Diagnostics;

namespace aldeVio
{
    class OperatorShapePreservingLengthLocal : OperatorShapePreservingLength
    {
        /// <summary>
        /// One end of an interval of a segment. m_factor is its position from 0 at the segment
        /// start to 1 at its end, and m_pGcs holds its geographic coordinates already scaled by the
        /// unit factor. m_geoLength is the current geodetic length of the interval ending at this
        /// entry.
        /// </summary>
        private struct StackStruct
        {
            public Point2D m_pGcs;
            public double m_factor;
            public double m_geoLength;

            public void SetValues(double factor, Point2D pGcs, double geoLength)
            {
                m_factor = factor;
                m_pGcs.x = pGcs.x;
                m_pGcs.y = pGcs.y;
                m_geoLength = geoLength;
            }

            /// <summary>
            /// Used when an entry's interval is cut, so that it now starts at a new midpoint and
            /// only the length changes.
            /// </summary>
            public void SetLength(double geoLength)
            {
                m_geoLength = geoLength;
            }
        }

        /// <summary>
        /// Returns 0 when no part of the path lies in the valid area. A pannable reference is
        /// clipped to a band between latitudes ±90, or ±π/2 when the GCS unit factor is 1, and the
        /// clip envelope keeps the path's own x extent. For a projected reference, both limits are
        /// first projected at longitude 0 to get y bounds in projected units. Other references are
        /// intersected with the PCS horizon.
        /// </summary>
        private double _ExecuteShapePreservingLength(MultiPath multipath, SpatialReference sr, SpatialReference gcs, ProjectionTransformation transformPcs2Gcs, ProgressTracker progressTracker)
        {
            double length;
            double difference;
            MultiPath clippedPath;
            if (((SpatialReferenceImpl)sr).IsPannable())
            {
                double yMax = 90;
                double yMin = -90;
                double unitToBaseFactor = ((SpatialReferenceImpl)gcs).GetUnit().GetUnitToBaseFactor();
                if (unitToBaseFactor == 1)
                {
                    yMax = 1.5707963267948966;
                    yMin = -1.5707963267948966;
                }
                if (sr.GetCoordinateSystemType() == SpatialReference.CSType.Projected)
                {
                    PeCoordinateArray peCoordinateArray = new PeCoordinateArray(2);
                    PeCoordSysValue mPeCoordSysVal = ((SpatialReferenceImpl)sr).m_peCoordSysVal;
                    ESRI.ArcGIS.PE.PeProjcs peProjcs = (ESRI.ArcGIS.PE.PeProjcs)((mPeCoordSysVal == null ? null : mPeCoordSysVal.m_peCoordSys));
                    peCoordinateArray.m_coords[0, 0] = 0;
                    peCoordinateArray.m_coords[0, 1] = yMax;
                    peCoordinateArray.m_coords[1, 0] = 0;
                    peCoordinateArray.m_coords[1, 1] = yMin;
                    bool projected = ESRI.ArcGIS.PE.PeCSTransformations.geogToProj(peProjcs, 2, peCoordinateArray.m_coords) == 2;
                    Debug.Assert(projected);
                    yMax = peCoordinateArray.m_coords[0, 1];
                    yMin = peCoordinateArray.m_coords[1, 1];
                }
                Envelope2D envelope2D = new Envelope2D();
                multipath.QueryEnvelope(ref envelope2D);
                envelope2D.ymin = yMin;
                envelope2D.ymax = yMax;
                clippedPath = (MultiPath)((OperatorClip)OperatorFactoryLocal.GetInstance().GetOperator(Operator.OperatorType.Clip)).Execute(multipath, envelope2D, sr, progressTracker);
            }
            else
            {
                Geometry pCSHorizon = ((SpatialReferenceImpl)sr).m_peCoordSysVal.GetPCSHorizon();
                clippedPath = (MultiPath)((OperatorIntersection)OperatorFactoryLocal.GetInstance().GetOperator(Operator.OperatorType.Intersection)).Execute(multipath, pCSHorizon, sr, progressTracker);
            }
            if (clippedPath.IsEmpty())
            {
                return 0;
            }
            // The first pass uses no extra splits and each later pass adds one. The loop stops
            // after 5 extra splits, when two passes differ by no more than 2e-8 times the newer
            // length, or once that length is 1 or less. Example: a newer length of 1000 stops it
            // when the change is at most 1000 * 2 * 1e-08 = 0.00002.
            double previousLength = this._ExecuteIterativeApproach(clippedPath, sr, gcs, transformPcs2Gcs, 0, progressTracker);
            int extraSplits = 0;
            do
            {
                extraSplits++;
                length = this._ExecuteIterativeApproach(clippedPath, sr, gcs, transformPcs2Gcs, extraSplits, progressTracker);
                difference = Math.Abs(length - previousLength);
                previousLength = length;
            }
            while (extraSplits < 5 && difference > (length + length) * 1e-08 && length > 1);
            return length;
        }

        /// <summary>
        /// For every segment of every path, this sums geodetic distances between points sampled
        /// along the segment in sr's coordinates. Each segment starts as one interval from factor 0
        /// to 1, whose length is the direct distance between its ends. An interval is halved at its
        /// middle factor. If the halves pass the split test, they replace it on the stack;
        /// otherwise the sum of the halves is added and the next stacked interval is taken.
        /// cExtraSplits allows that many further halvings below a refined interval whenever its
        /// halves differ at all.
        /// </summary>
        private double _ExecuteIterativeApproach(MultiPath multipath, SpatialReference sr, SpatialReference gcs, ProjectionTransformation transformPcs2Gcs, int cExtraSplits, ProgressTracker progressTracker)
        {
            ESRI.ArcGIS.PE.PeDouble peDouble = new ESRI.ArcGIS.PE.PeDouble();
            PeCoordSysValue gcsCoordSysVal = ((SpatialReferenceImpl)gcs).m_peCoordSysVal;
            ESRI.ArcGIS.PE.PeSpheroid spheroid = ((ESRI.ArcGIS.PE.PeGeogcs)(gcsCoordSysVal == null ? null : gcsCoordSysVal.m_peCoordSys)).getDatum().getSpheroid();
            double flattening = spheroid.getFlattening();
            double axis = spheroid.getAxis();
            double eSquared = (2 - flattening) * flattening;
            double unitToBaseFactor = ((SpatialReferenceImpl)gcs).GetUnit().GetUnitToBaseFactor();
            int counter = 0;
            // The split test refuses to push once top reaches 38, which keeps the stack indexes
            // below 40 and limits how deep one segment is halved.
            OperatorShapePreservingLengthLocal.StackStruct[] stack = new OperatorShapePreservingLengthLocal.StackStruct[40];
            int[] splitsStack = new int[40];
            OperatorShapePreservingLengthLocal.StackStruct startEntry = new OperatorShapePreservingLengthLocal.StackStruct();
            OperatorShapePreservingLengthLocal.StackStruct endEntry = new OperatorShapePreservingLengthLocal.StackStruct();
            PeCoordinateArray peCoordinateArray = new PeCoordinateArray(2);
            PeCoordSysValue mPeCoordSysVal = ((SpatialReferenceImpl)sr).m_peCoordSysVal;
            ESRI.ArcGIS.PE.PeProjcs peProjcs = (ESRI.ArcGIS.PE.PeProjcs)((mPeCoordSysVal == null ? null : mPeCoordSysVal.m_peCoordSys));
            Point2D startGcs = new Point2D();
            Point2D endGcs = new Point2D();
            Point2D midPoint = new Point2D();
            Point2D midGcs = new Point2D();
            double totalLength = 0;
            MultiPath.SegmentIterator segmentIterator = multipath.QuerySegmentIterator();
            while (segmentIterator.NextPath())
            {
                while (segmentIterator.m_impl.HasNextSegment())
                {
                    Segment segment = segmentIterator.m_impl.NextSegment();
                    Point2D startXY = segment.GetStartXY();
                    Point2D endXY = segment.GetEndXY();
                    // In a projected reference both ends are converted in place by projToGeog, and
                    // the result count is checked only by Debug.Assert. Either way, the
                    // coordinates are scaled by the GCS unit factor before geodetic_distance.
                    if (sr.GetCoordinateSystemType() == SpatialReference.CSType.Projected)
                    {
                        peCoordinateArray.m_coords[0, 0] = startXY.x;
                        peCoordinateArray.m_coords[0, 1] = startXY.y;
                        peCoordinateArray.m_coords[1, 0] = endXY.x;
                        peCoordinateArray.m_coords[1, 1] = endXY.y;
                        bool projected = ESRI.ArcGIS.PE.PeCSTransformations.projToGeog(peProjcs, 2, peCoordinateArray.m_coords) == 2;
                        Debug.Assert(projected);
                        startGcs.x = peCoordinateArray.m_coords[0, 0] * unitToBaseFactor;
                        startGcs.y = peCoordinateArray.m_coords[0, 1] * unitToBaseFactor;
                        endGcs.x = peCoordinateArray.m_coords[1, 0] * unitToBaseFactor;
                        endGcs.y = peCoordinateArray.m_coords[1, 1] * unitToBaseFactor;
                    }
                    else
                    {
                        startGcs.x = startXY.x * unitToBaseFactor;
                        startGcs.y = startXY.y * unitToBaseFactor;
                        endGcs.x = endXY.x * unitToBaseFactor;
                        endGcs.y = endXY.y * unitToBaseFactor;
                    }
                    ESRI.ArcGIS.PE.PeLineType.geodetic_distance(axis, eSquared, startGcs.x, startGcs.y, endGcs.x, endGcs.y, peDouble, null, null, 0);
                    double segmentLength = peDouble.val;
                    startEntry.SetValues(0, startGcs, double.NaN);
                    endEntry.SetValues(1, endGcs, segmentLength);
                    int splitsLeft = cExtraSplits;
                    // The segment end sits in slot 0. The loop ends when an interval is accepted
                    // while top is 0, which is the last piece up to the segment end.
                    stack[0] = endEntry;
                    splitsStack[0] = cExtraSplits;
                    int top = 0;
                    do
                    {
                        // The tracker is polled on the first step and on every 1000th step after
                        // it, counted across all segments. A false answer throws user_canceled.
                        if (counter % 1000 == 0 && progressTracker != null && !progressTracker.Progress(-1, -1))
                        {
                            throw new GeometryException(GeometryException.Reason.user_canceled);
                        }
                        counter++;
                        // The midpoint lies on the drawn segment in sr's coordinates at the
                        // average factor, not on the geodesic. Example: factors 0 and 0.5 give
                        // 0.25, the point a quarter of the way from startXY to endXY.
                        double factor = (endEntry.m_factor + startEntry.m_factor) * 0.5;
                        midPoint.x = (endXY.x - startXY.x) * factor + startXY.x;
                        midPoint.y = (endXY.y - startXY.y) * factor + startXY.y;
                        if (sr.GetCoordinateSystemType() == SpatialReference.CSType.Projected)
                        {
                            peCoordinateArray.Set(0, 0, midPoint.x);
                            peCoordinateArray.Set(0, 1, midPoint.y);
                            bool projected = ESRI.ArcGIS.PE.PeCSTransformations.projToGeog(peProjcs, 1, peCoordinateArray.m_coords) == 1;
                            Debug.Assert(projected);
                            midGcs.x = peCoordinateArray.Get(0, 0) * unitToBaseFactor;
                            midGcs.y = peCoordinateArray.Get(0, 1) * unitToBaseFactor;
                        }
                        else
                        {
                            midGcs.SetCoords(midPoint);
                            midGcs.Scale(unitToBaseFactor);
                        }
                        startGcs.SetCoords(startEntry.m_pGcs);
                        endGcs.SetCoords(endEntry.m_pGcs);
                        ESRI.ArcGIS.PE.PeLineType.geodetic_distance(axis, eSquared, startGcs.x, startGcs.y, midGcs.x, midGcs.y, peDouble, null, null, 0);
                        double firstHalfLength = peDouble.val;
                        ESRI.ArcGIS.PE.PeLineType.geodetic_distance(axis, eSquared, midGcs.x, midGcs.y, endGcs.x, endGcs.y, peDouble, null, null, 0);
                        double secondHalfLength = peDouble.val;
                        double unsplitLength = endEntry.m_geoLength;
                        double splitLength = secondHalfLength + firstHalfLength;
                        // refine holds only where the extra-split budget is untouched, the halves
                        // total at least 0.5, and their sum differs from the whole by more than
                        // 1e-08 times both together. Otherwise a split needs remaining extra
                        // splits and halves that differ at all.
                        bool refine = splitsLeft == cExtraSplits && splitLength >= 0.5 && Math.Abs(splitLength - unsplitLength) > (splitLength + unsplitLength) * 1e-08;
                        if (top < 38 && (refine || Math.Abs(splitLength - unsplitLength) > 0 && splitsLeft > 0))
                        {
                            // The end entry, now carrying the second half's length, stays in slot
                            // top, and the midpoint entry with the first half's length is pushed
                            // above it. This means the first half is examined next.
                            endEntry.SetLength(secondHalfLength);
                            stack[top] = endEntry;
                            endEntry.SetValues(factor, midGcs, firstHalfLength);
                            top++;
                            stack[top] = endEntry;
                            Debug.Assert(top < 40);
                            // A refined split gives the new first half a full budget, while an
                            // extra split takes one from the budget of both halves.
                            if (refine)
                            {
                                splitsLeft = cExtraSplits;
                                splitsStack[top] = cExtraSplits;
                            }
                            else
                            {
                                splitsLeft--;
                                splitsStack[top - 1] = splitsLeft;
                                splitsStack[top] = splitsLeft;
                            }
                        }
                        else
                        {
                            // An accepted interval adds the sum of its halves, not its unsplit
                            // length. Its end becomes the next start, and the entry below it, with
                            // its saved budget, becomes the next end.
                            totalLength = splitLength + totalLength;
                            if (top == 0)
                            {
                                break;
                            }
                            startEntry = endEntry;
                            top--;
                            endEntry = stack[top];
                            splitsLeft = splitsStack[top];
                        }
                    }
                    while (top >= 0);
                }
            }
            return totalLength;
        }

        public OperatorShapePreservingLengthLocal(OperatorFactory engine) : base(engine)
        { }

        public override double Execute(Geometry geom, SpatialReference sr, ProgressTracker progressTracker)
        {
            SimpleGeometryCursor simpleGeometryCursor = new SimpleGeometryCursor(geom);
            return this.Execute(simpleGeometryCursor, sr, progressTracker)[0];
        }

        /// <summary>
        /// Returns null for a null cursor; otherwise it returns one length per geometry read, in
        /// input order. Empty geometries and those of dimension below 1 give 0. An envelope is
        /// measured as the boundary of a polygon built from it. A type code with bit 8 (value 256)
        /// set is cast to Segment and measured as a one-segment polyline, and any other type is
        /// cast to MultiPath.
        /// </summary>
        public override double[] Execute(GeometryCursor geoms, SpatialReference sr, ProgressTracker progressTracker)
        {
            ProjectionTransformation projectionTransformation = null;
            if (geoms == null)
            {
                return null;
            }
            SpatialReference gCS = sr.GetGCS();
            if (gCS != sr)
            {
                projectionTransformation = ProjectionTransformationImpl.CreateImpl((SpatialReferenceImpl)sr, (SpatialReferenceImpl)gCS, null);
            }
            int count = 0;
            DynamicArray<double> dynamicArray = new DynamicArray<double>(100);
            Geometry geometry = geoms.Next();
            while (geometry != null)
            {
                // The tracker is polled once per geometry, before its length is computed.
                if (progressTracker != null && !progressTracker.Progress(-1, -1))
                {
                    throw new GeometryException(GeometryException.Reason.user_canceled);
                }
                count++;
                if (geometry.IsEmpty())
                {
                    dynamicArray.Add(0);
                }
                else if (geometry.GetDimension() < 1)
                {
                    dynamicArray.Add(0);
                }
                else
                {
                    Geometry.GeometryType geometryType = geometry.GetGeometryType();
                    if (geometryType == Geometry.GeometryType.enumEnvelope)
                    {
                        Polygon polygon = new Polygon();
                        polygon.AddEnvelope((Envelope)geometry, false);
                        dynamicArray.Add(this._ExecuteShapePreservingLength(polygon, sr, gCS, projectionTransformation, progressTracker));
                    }
                    else if (((int)geometryType >> 8 & 1) != 0)
                    {
                        Polyline polyline = new Polyline();
                        polyline.AddSegment((Segment)geometry, true);
                        dynamicArray.Add(this._ExecuteShapePreservingLength(polyline, sr, gCS, projectionTransformation, progressTracker));
                    }
                    else
                    {
                        dynamicArray.Add(this._ExecuteShapePreservingLength((MultiPath)geometry, sr, gCS, projectionTransformation, progressTracker));
                    }
                }
                geometry = geoms.Next();
            }
            // The collected lengths are copied into an array sized to the number of geometries
            // read.
            double[] lengths = new double[count];
            for (int index = 0; index < count; index++)
            {
                lengths[index] = dynamicArray.Get(index);
            }
            return lengths;
        }
    }
}
