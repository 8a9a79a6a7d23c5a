using System;
using System.Diagnostics;
using ESRI.ArcGIS.PE;

namespace aldeVio
{
    /// <summary>
    /// Helper class used to make the calculation of geodetic polygon area
    /// </summary>
    /// <remarks>
    /// This class will perform a computation of the area of a geodetic polygon. 
    /// </remarks>
    internal class GeodeticAreaCalculator
    {
        // Projection Engine code of the angular unit radian.
        private const int PeRadianUnitCode = 9101;
        // Projection Engine code of the linear unit meter.
        private const int PeMeterUnitCode = 9001;
        // Projection Engine code of the cylindrical equal area projection.
        private const int PeCylindricalEqualAreaCode = 43034;
        // Projection Engine code of the Lambert azimuthal equal area projection.
        private const int PeLambertAzimuthalEqualAreaCode = 43033;

        private double m_a;
        private double m_eSquared;

        private SpatialReferenceImpl m_inputSR;
        private SpatialReferenceImpl m_inputGCS;

        // Stores the transformation from the input spatial reference's PCS to GCS,
        // if it's not null.
        private ProjectionTransformation m_transformPcs2Gcs;
        private GeodeticCurve.Type m_curveType;

        private ProgressTracker m_progressTracker;
        private Transformation2D m_scaleToRadians;
        private Transformation2D m_scaleToDegrees;


        #region helpers

        private struct StackStruct
        {
            public Point2D m_pPCS;
            public double m_factor;
            public void SetValues(double factor, Point2D pPCS)
            {
                m_factor = factor;
                m_pPCS = pPCS;
            }
        };

        #endregion helpers

        private double _ExecutePolygonGeodeticArea(Polygon polygon)
        {
            // Only straight-line segments are supported; curves are rejected before any copy or
            // projection is made.
            if (polygon.HasNonLinearSegments())
            {
                if (GeometryException.m_assertOnException)
                    Debug.Assert(false);
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }

            Polygon polygonSimple;
            double dRes;
            int cExtraSplits;
            SpatialReference equalAreaPcs;
            PeSpheroid spheroid;
            double f;
            PeCoordSysValue pv1;
            PeCoordSysValue pv;
            double area;
            double errRel;

            OperatorFactoryLocal factory = OperatorFactoryLocal.GetInstance();
            OperatorSimplify opSimplify = (OperatorSimplify)factory.GetOperator(Operator.OperatorType.Simplify);
            OperatorProject opProject = (OperatorProject)factory.GetOperator(Operator.OperatorType.Project);

            // Work on a clone with attributes dropped, so the caller's polygon is never moved,
            // clipped or scaled in place.
            polygonSimple = (Polygon)polygon.Clone();
            polygonSimple.DropAllAttributes();

            // if the input spatial reference is pannable, move the input geometry so 
            // that its mid-longitude is within the pannable extent. 
            if (m_inputSR.IsPannable())
            {
                Envelope2D geomEnv = new Envelope2D();
                polygonSimple.QueryEnvelope(ref geomEnv);

                Envelope2D inputSRPannableExtent = m_inputSR._GetPannableExtent();
                // Panning only happens when the envelope leaves the pannable extent, so geometry
                // already inside keeps its coordinates.
                if (!inputSRPannableExtent.Contains(geomEnv))
                {
                    // Get the displacement between the pannable extent and the geometry
                    // in the x direction.
                    double dx = (inputSRPannableExtent.xmax + inputSRPannableExtent.xmin) * 0.5 - (geomEnv.xmax + geomEnv.xmin) * 0.5;
                    Transformation2D translateMat = new Transformation2D();
                    translateMat.SetShift(dx, 0);
                    polygonSimple.ApplyTransformation(translateMat);

                    // Compute the new geometry envelope
                    geomEnv.Move(dx, 0);

                    Envelope1D pannableIntervalX = new Envelope1D();
                    inputSRPannableExtent.QueryIntervalX(ref pannableIntervalX);
                    Envelope1D geomIntervalX = new Envelope1D();
                    geomEnv.QueryIntervalX(ref geomIntervalX);
                    // If the geometry is still wider than the pannable extent, fold it into
                    // the 360 degree range; otherwise clip it at the top and bottom.
                    if (!pannableIntervalX.Contains(geomIntervalX))
                        polygonSimple = (Polygon)opProject.FoldInto360RangeGeodetic(polygonSimple, m_inputSR, m_curveType);
                    else
                        polygonSimple = InternalUtils.ClipGeometryFromTopAndBottom(polygonSimple, m_inputSR) as Polygon;
                }
            }

            // From here polygonGCS holds geographic coordinates in the input GCS units, whichever
            // branch runs.
            Polygon polygonGCS;
            if (m_transformPcs2Gcs != null)
            {
                // The HTransform class will place any longitude of -180 on the opposite dateline, 
                //   so we do need to call Simplify first.
                polygonSimple = (Polygon)opSimplify.Execute(polygonSimple, m_inputSR, false, m_progressTracker);

                // CreateInstance gives an empty polygon of the same kind to receive the projected
                // vertices.
                polygonGCS = (Polygon)polygonSimple.CreateInstance(); // we will need a polygon as an intermediate
                if (!InternalUtils.ProjectMultiPathVertices(m_transformPcs2Gcs, polygonSimple, polygonGCS, m_progressTracker))
                {
                    // We could not use the MultiPath vertex access interface.
                    //   Do a full project, which will make a copy.
                    polygonGCS = (Polygon)opProject.Execute(polygonSimple, m_transformPcs2Gcs, m_progressTracker);
                }
            }
            else
            {
                polygonGCS = (Polygon)opSimplify.Execute(polygonSimple, m_inputGCS, false, m_progressTracker);
            }
            // An input that simplifies or projects to nothing has zero area; this also keeps the
            // relative error below from dividing by zero.
            if (polygonGCS.IsEmpty())
                return 0;

            // The implementation object is scaled in place, so polygonGCS itself holds radians
            // after this step.
            MultiPathImpl polygonGCSimpl = (MultiPathImpl)polygonGCS._GetImpl(); // break const

            // scale GCS coords to radians
            double scaleFactor = m_inputGCS.GetUnit().GetUnitToBaseFactor();
            PeAngunit angUnit = PeFactory.angunit(PeRadianUnitCode);
            pv = m_inputGCS.m_peCoordSysVal;
            PeGeogcs pv_m_peCoordSys = (PeGeogcs)(pv == null ? null : pv.m_peCoordSys);
            // Same datum and spheroid as the input GCS but with radian units, so the projection
            // parameters and PE calls below all work in radians.
            AutoPECoordSys newGeogcs = new AutoPECoordSys(pv_m_peCoordSys.cloneAlterUnits(angUnit));
            // The radian copy is no longer the coded system; with the code kept it would replace
            // that code's entry in the spatial reference cache.
            newGeogcs.op_Implicit().setCode(0, null, null);
            equalAreaPcs = SpatialReferenceImpl.CreateImpl(
                newGeogcs.op_Implicit(),
                (PeVertcs)null,
                SpatialReferencePrecisionDescriptor.Precision.enumInteger64);

            m_scaleToRadians = new Transformation2D();
            m_scaleToRadians.SetScale(scaleFactor);
            polygonGCSimpl.ApplyTransformation(m_scaleToRadians);

            // The inverse scale, back to the input units, is kept alongside the forward one.
            m_scaleToDegrees = (Transformation2D)m_scaleToRadians.Clone();
            m_scaleToDegrees.Invert();

            // get ellipsoid info
            pv1 = ((SpatialReferenceImpl)equalAreaPcs).m_peCoordSysVal;
            PeGeogcs pv1_m_peCoordSys = (PeGeogcs)(pv1 == null ? null : pv1.m_peCoordSys);
            spheroid = pv1_m_peCoordSys.getDatum().getSpheroid();
            f = spheroid.getFlattening();
            m_a = spheroid.getAxis();
            // First eccentricity squared from the flattening: e^2 = 2f - f^2 = (2 - f) * f.
            m_eSquared = (2.0 - f) * f;

            // Figure out the extent of the geometry
            Envelope2D geomEnv2d = new Envelope2D();
            polygonGCSimpl.QueryEnvelope(ref geomEnv2d);

            // Each pass allows one more forced split per edge; the loop stops once two successive
            // results differ by at most 1e-8 relative.
            cExtraSplits = 0;
            dRes = _ExecuteClippedPolygonGeodeticArea(polygonGCS, equalAreaPcs, cExtraSplits);
            do
            {
                cExtraSplits++;
                area = _ExecuteClippedPolygonGeodeticArea(polygonGCS, equalAreaPcs, cExtraSplits);
                // dRes is not zero here, because an empty polygon has already returned 0 above.
                errRel = Math.Abs((area - dRes) / dRes);
                dRes = area;
            } while (errRel > 1e-8);

            return area;
        }

        /// <summary>
        /// Sums the planar area of the projected polygon and a correction for every edge, found by
        /// bisecting the geodesic between the edge's end points and adding the triangle area each
        /// midpoint adds to the straight chord.
        /// </summary>
        private double _ExecuteClippedPolygonGeodeticArea(Polygon polygonGCS, SpatialReference gcs, int cExtraSplits)
        {
            int stackTop;
            double dPolyDist, dLinearPolyArea, dRes, dThreshArea, dFactor;
            int cPointsSegLen, count;
            PeCoordinateArray pca;

            long tries = 0;

            PeDouble peDistance = new PeDouble(), peAzimuth = new PeDouble();

            // create a PCS that has equal area units for the area calculation
            Envelope2D envelope = new Envelope2D();
            polygonGCS.QueryEnvelope(ref envelope);
            // The equal-area projection is centred on this polygon's own extent, so distortion of
            // shape stays small near the polygon.
            SpatialReference equalAreaPcs = _GetEqualAreaPcsInstance(gcs, envelope);

            // project the geometry to the equal area pcs
            Polygon polygonPCS = (Polygon)polygonGCS.Clone();
            InternalUtils.PEgeogToProj((SpatialReferenceImpl)equalAreaPcs, polygonPCS);

            // Both streams hold interleaved x,y pairs, so vertex k starts at index 2k; the
            // projected and geographic polygons must have matching vertex indices.
            AttributeStreamOfDbl streamPCS = (AttributeStreamOfDbl)((MultiVertexGeometryImpl)polygonPCS._GetImpl()).GetAttributeStreamRef(VertexDescription.Semantics.POSITION);
            AttributeStreamOfDbl streamGCS = (AttributeStreamOfDbl)((MultiVertexGeometryImpl)polygonGCS._GetImpl()).GetAttributeStreamRef(VertexDescription.Semantics.POSITION);

            cPointsSegLen = 0;
            dPolyDist = 0.0;
            PeDouble peLongitude = new PeDouble();
            PeDouble peLatitude = new PeDouble();
            pca = new PeCoordinateArray(1);

            // The bisection depth is bounded by the stack size; a deeper split trips the overflow
            // assert below.
            const int maxStability = 40;
            StackStruct[] intervalStack = new StackStruct[maxStability];
            int[] splitStack = new int[maxStability];
            StackStruct stackItem = new StackStruct(), stackParam = new StackStruct();
            PeProjcs pv_peEqualAreaPcs = (PeProjcs)((SpatialReferenceImpl)(equalAreaPcs)).GetPECoordSys();
            stackTop = 0;
            dLinearPolyArea = polygonPCS.CalculateArea2D();

            // Pieces are accepted once their area falls below this threshold: one part in 1e10 of
            // the planar area plus 1e-6 square units.
            dThreshArea = Math.Abs(dLinearPolyArea) * 1e-10 + 1e-06;
            dRes = 0.0;
            if (dLinearPolyArea >= 0.0)
                dFactor = 1.0;
            else
                dFactor = -1.0;

            Debug.Assert(dFactor == 1.0);

            count = polygonGCS.GetPathCount();
            Point2D ptEnd1Gcs, ptEnd2Gcs;
            Point2D pt1Pcs, pt2Pcs, ptPcsCalib;
            ptEnd1Gcs = new Point2D();
            ptEnd2Gcs = new Point2D();
            pt1Pcs = new Point2D();
            pt2Pcs = new Point2D();
            ptPcsCalib = new Point2D();

            int startProjIdx = polygonGCS.GetPathStart(0);
            for (int i = 0; i < count; i++)
            {
                int nextPathStart = polygonGCS.GetPathEnd(i);
                bool bSameIdx = nextPathStart == polygonPCS.GetPathEnd(i);
                Debug.Assert(bSameIdx);   // If the path counts are differnt we need to handle this in a different way.

                // Start each ring at its last vertex so the first edge processed is the closing
                // edge back to the path start.
                streamPCS.Read((nextPathStart - 1) * 2, ref pt1Pcs);
                streamGCS.Read((nextPathStart - 1) * 2, ref ptEnd1Gcs);

                // Sanitize input points in a way that we will not leave one path and would
                // make an unconnected polygon (see the clip of the geometry in the prepare code).
                if (Math.Abs(ptEnd1Gcs.y) > 0.5 * Math.PI)
                    ptEnd1Gcs.y = MathUtils.CopySign(0.5 * Math.PI, ptEnd1Gcs.y);

                // Get the start index for the projected vertex array.
                int startProjIdxI = startProjIdx;
                while (startProjIdxI < nextPathStart)
                {
                    streamPCS.Read(startProjIdxI * 2, ref pt2Pcs);
                    streamGCS.Read(startProjIdxI * 2, ref ptEnd2Gcs);

                    // Sanitize input points in a way that we will not leave one path and would
                    // make an unconnected polygon (see the clip of the geometry in the prepare code).
                    if (Math.Abs(ptEnd2Gcs.y) > 0.5 * Math.PI)
                        ptEnd2Gcs.y = MathUtils.CopySign(0.5 * Math.PI, ptEnd2Gcs.y);

                    // Only segments of at least 50 projected units are refined.
                    if (Point2D.Distance(pt1Pcs, pt2Pcs) >= 50.0)
                    {
                        // An edge with both ends on the equator already follows the geodesic, so
                        // no correction is needed.
                        if (ptEnd1Gcs.y != 0 || ptEnd2Gcs.y != 0)
                        {
                            // geodesic distance and azimuth between the segment end points
                            PeLineType.geodetic_distance(m_a, m_eSquared,
                                ptEnd1Gcs.x, ptEnd1Gcs.y,
                                ptEnd2Gcs.x, ptEnd2Gcs.y,
                                 peDistance, peAzimuth,
                                null, (int)m_curveType);
                            double distance = peDistance.val;
                            double azimuth = peAzimuth.val;

                            // push the pair of points we're interested in onto the stack
                            stackItem.SetValues(0, pt1Pcs);

                            stackParam.SetValues(1.0, pt2Pcs);

                            int extraSplits = cExtraSplits;
                            intervalStack[0] = stackParam;
                            splitStack[0] = cExtraSplits;

                            stackTop = 0;
                            int extraSplitsStackTop = -1;

                            // process the stack accumulating the area
                            do
                            {
                                // Progress is reported every 1000 midpoints; a tracker that
                                // returns false cancels the whole calculation.
                                if (tries++ % 1000 == 0)
                                {
                                    ProgressTracker pProgTrack = m_progressTracker;
                                    // track it if there's a pTracker
                                    if (null != pProgTrack && !pProgTrack.Progress(-1, -1))
                                        throw new GeometryException(GeometryException.Reason.user_canceled);
                                }

                                // Midpoint fraction of the current interval, e.g. 0 and 1 give
                                // 0.5, then 0 and 0.5 give 0.25.
                                double factor = (stackParam.m_factor + stackItem.m_factor) * 0.5;

                                PeLineType.geodetic_coordinate(m_a, m_eSquared,
                                    ptEnd1Gcs.x, ptEnd1Gcs.y,
                                    factor * distance, azimuth,
                                    peLongitude, peLatitude, (int)m_curveType);
                                Point2D ptGCSCalib = new Point2D(peLongitude.val, peLatitude.val);

                                pca.Set(0, 0, ptGCSCalib.x);
                                pca.Set(0, 1, ptGCSCalib.y);
                                byte gcsToPcsResult = (PeCSTransformations.geogToProj(pv_peEqualAreaPcs, 1, pca.op_Implicit()) == 1) ? (byte)1 : (byte)0;
                                Debug.Assert(gcsToPcsResult != 0);//gcs to pcs 

                                ptPcsCalib.x = pca.Get(0, 0); ptPcsCalib.y = pca.Get(0, 1);

                                // Offset gives a signed distance of the midpoint from the chord;
                                // with the chord length it yields the signed triangle area, base *
                                // height / 2.
                                double ringAreaRelative = -ptPcsCalib.Offset(stackItem.m_pPCS, stackParam.m_pPCS);
                                dPolyDist = Point2D.Distance(stackItem.m_pPCS, stackParam.m_pPCS) * (ringAreaRelative * 0.5);
                                byte distCalcIsNum = !Double.IsNaN(dPolyDist) ? (byte)1 : (byte)0;
                                Debug.Assert(distCalcIsNum != 0);//distance calculation no nums

                                cPointsSegLen++;

                                dRes += dPolyDist;
                                // A piece below the threshold is final only when it is exactly
                                // zero or no forced splits remain; otherwise it is split again.
                                if (!(Math.Abs(dPolyDist) > dThreshArea))
                                {
                                    // if I keep this section of the stack
                                    if ((Math.Abs(dPolyDist) <= 0) || (extraSplits <= 0))
                                    {
                                        // done with the whole stack, so break out of the while loop
                                        if (stackTop == 0)
                                            break;

                                        // The finished upper end becomes the next lower end, so
                                        // the intervals are walked from the first point towards
                                        // the second.
                                        stackItem = stackParam;

                                        // take something off the stack
                                        stackTop--;
                                        extraSplitsStackTop = extraSplitsStackTop - 1;
                                        stackParam = intervalStack[stackTop];
                                        extraSplits = splitStack[stackTop];
                                        continue;
                                    }
                                }

                                // split the interval and push its midpoint onto the stack
                                stackParam.SetValues(factor, ptPcsCalib);
                                stackTop++;
                                extraSplitsStackTop = extraSplitsStackTop + 1;
                                intervalStack[stackTop] = stackParam;

                                byte bSMax = (byte)(stackTop < maxStability ? 1 : 0);
                                Debug.Assert(bSMax != 0); // stack overflow

                                // Forced splits count down only while pieces are below the
                                // threshold; larger pieces carry on with the count they inherited.
                                if (Math.Abs(dPolyDist) <= dThreshArea)
                                {
                                    //   and compute less splitting 
                                    extraSplits--;
                                    splitStack[extraSplitsStackTop] = extraSplits;
                                    splitStack[stackTop] = extraSplits;
                                }
                                else // dPolyDist > dThreshArea
                                {
                                    extraSplits = splitStack[extraSplitsStackTop];
                                    splitStack[stackTop] = extraSplits;
                                }

                                // loop until the interval stack is empty
                            } while (0 <= stackTop);
                        }
                    }

                    startProjIdxI++;
                    pt1Pcs = pt2Pcs;
                    ptEnd1Gcs = ptEnd2Gcs;
                }
                startProjIdx = nextPathStart;
            }

            // The corrections are added to the planar area and the absolute value is returned, so
            // ring orientation does not change the sign.
            return Math.Abs(dRes + dLinearPolyArea);
        }


        // this is used to equal area project the polygon at hand
        // when it needs to be reprojected
        private SpatialReference _GetEqualAreaPcsInstance(SpatialReference gcs, Envelope2D envelope)
        {
            // Unused parameter slots stay null; slot positions follow the order the Projection
            // Engine expects for these names.
            PeParameter[] parameters = new PeParameter[16];

            for (int j = 0; j < 16; j++)
            {
                parameters[j] = null;
            }

            PeCoordSysValue pv;
            PeProjection pProjection;
            PeGeogcs pGeogcs;
            PeLinunit pLinUnit;

            // set the central meridian to the middle of the extent
            double xcenter = (envelope.xmax + envelope.xmin) * 0.5;
            parameters[2] = PeParameter.fromArgs("Central_Meridian", xcenter);

            // set the latitude of the origin to the middle of the extent
            double ycenter = (envelope.ymax + envelope.ymin) * 0.5;
            parameters[6] = PeParameter.fromArgs("Latitude_of_Origin", ycenter);
            // and no false north / east, although it doesn't matter cause we don't look at them

            parameters[0] = PeParameter.fromArgs("False_Easting", 0.0);
            parameters[1] = PeParameter.fromArgs("False_Northing", 0.0);

            double ext = envelope.ymax - envelope.ymin;
            // Extents reaching the band between 45 degrees south and north use the cylindrical
            // projection; extents wholly beyond either 45 degree parallel use the polar azimuthal
            // one.
            if ((envelope.ymin <= Math.PI / 4.0) && (envelope.ymax >= -(Math.PI / 4.0))) // If the extent reaches between 45 degrees south and north
            {
                // cylindrical equal area with the standard parallel at 2/3 of the extent
                parameters[3] = PeParameter.fromArgs("Standard_Parallel_1", envelope.ymin + ext * (2.0 / 3.0));
                pProjection = PeFactory.projection(PeCylindricalEqualAreaCode);
            }
            else
            {
                // azimuthal equal area centered on the nearer pole
                parameters[6] = PeParameter.fromArgs("Latitude_of_Origin",
                            MathUtils.CopySign(Math.PI / 2.0, ycenter));

                pProjection = PeFactory.projection(PeLambertAzimuthalEqualAreaCode);
            }

            pLinUnit = PeFactory.linunit(PeMeterUnitCode);
            pv = ((SpatialReferenceImpl)gcs).m_peCoordSysVal;
            PeGeogcs pv_m_peCoordSys = (PeGeogcs)(pv == null ? null : pv.m_peCoordSys);
            pGeogcs = (PeGeogcs)(pv_m_peCoordSys).clone(); // to be sure we don't inadvertently alter the input

            AutoPECoordSys projcs = new AutoPECoordSys(
                PeProjcs.fromArgs("EqualAreaPCS", pGeogcs, pProjection, parameters, pLinUnit));
            return SpatialReferenceImpl.CreateImpl(
                projcs.op_Implicit(),
                (PeVertcs)null,
                SpatialReferencePrecisionDescriptor.Precision.enumInteger64);
        }

        public GeodeticAreaCalculator(
            SpatialReference sr,
            GeodeticCurve.Type curveType,
            ProgressTracker progressTracker)
        {
            m_curveType = curveType;
            m_progressTracker = progressTracker;

            m_inputSR = (SpatialReferenceImpl)sr;
            // For a geographic input, GetGCS may return the same object; Calculate checks
            // reference equality to skip the PCS to GCS step.
            m_inputGCS = (SpatialReferenceImpl)sr.GetGCS();
        }

        public double Calculate(Geometry geometry)
        {
            // Points, lines and empty geometries have no area.
            if (geometry.IsEmpty() || geometry.GetDimension() < 2)
                return 0.0;

            if (geometry.GetGeometryType() == Geometry.GeometryType.enumEnvelope)
            {
                Polygon polygon = new Polygon();
                // Envelopes are turned into a polygon and sent through the same path.
                polygon.AddEnvelope((Envelope)geometry, false);
                return Calculate(polygon);
            }

            SpatialReferenceImpl pSR = (SpatialReferenceImpl)m_inputSR;
            SpatialReferenceImpl pSRGCS = (SpatialReferenceImpl)m_inputGCS;
            // The transformation to the GCS is created once, on the first call, and reused by
            // later calls on this instance.
            if (!ReferenceEquals(pSR, pSRGCS)
                    && m_transformPcs2Gcs == null)
            {
                m_transformPcs2Gcs = ProjectionTransformation.CreateEx(
                        pSR, pSRGCS, null);
            }

            // requires Polygon in S2
            byte isPolygon = (byte)(geometry.GetGeometryType() == Geometry.GeometryType.enumPolygon ? 1 : 0);
            Debug.Assert(isPolygon != 0);

            return _ExecutePolygonGeodeticArea((Polygon)geometry);
        }
    }
}
