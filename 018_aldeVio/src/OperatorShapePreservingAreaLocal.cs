/*
 * Computes an area for polygons that follows the earth's curvature, working from a planar or
 * geographic spatial reference. The entry point simplifies each geometry and sends it down one of
 * two paths. For pannable references, the polygon is cut into strips along x and into latitude
 * bands. Each piece is measured with a projection fitted to it, or with an adaptive edge
 * correction. For other references, the polygon is densified, clipped into three latitude bands,
 * and each band is projected to an equal-area system fitted to its extent. Both paths shrink the
 * densification step or raise the split budget until successive results agree.
 */
using System;
using ESRI.ArcGIS.PE;

using ESRI.ArcGIS.Geometry;

namespace aldeVio
{
    /// <summary>
    /// Stateless apart from the engine handed to the base class; every helper builds its operators,
    /// projections and temporary polygons on each call.
    /// </summary>
    internal class OperatorShapePreservingAreaLocal:OperatorShapePreservingArea  
    {
        /// <summary>
        /// Integer codes handed to PeFactory to build the meter linear unit and the three
        /// equal-area projection algorithms chosen in _GetEqualAreaPcsInstance.
        /// </summary>
        private const int PE_LINUNIT_METER = 9001;
        private const int PE_PRJ_ALBERS = 43007;
        private const int PE_PRJ_LAMBERT_AZIMUTHAL_EQUAL_AREA = 43033;
        private const int PE_PRJ_CYLINDRICAL_EQUAL_AREA = 43034;

        /// <summary>
        /// Sums the areas of the polygon's pieces in a pannable reference. It walks strips of at
        /// most two thirds of the pannable width from west to east. In each strip it measures five
        /// latitude bands: the two bands beyond 85 degrees use the densify-and-project method, and
        /// the three inner bands use the iterative edge correction.
        /// </summary>
        double _ExecuteShapePreservingAreaPannable(Polygon simplePolygon, SpatialReference sr, SpatialReference gcs,
                                                   ProjectionTransformation transformPcs2Gcs,
                                                   ProgressTracker progressTracker)
        {
             OperatorClip opClip = (OperatorClip)OperatorFactoryLocal.GetInstance().GetOperator(
                                Operator.OperatorType.Clip);

            // Band edges start as degree values (90, 85, 75, -60, -85, -90); the variable names do
            // not match the values they hold.
            double piBy2 = 90.0;
            double piBy2M5 = 85.0;
            double piBy12M5 = 75.0;
            double piBy3 = -60.0;
            double piBy2M5N = -piBy2M5;
            double piBy2N = -piBy2;

            double gcsUnitToRadianFactor = ((SpatialReferenceImpl)gcs).GetUnit().GetUnitToBaseFactor();
            // A unit-to-base factor of exactly 1 means the geographic unit is the base angular
            // unit, so the same edges are rewritten in radians.
            if (gcsUnitToRadianFactor == 1)
            {
                piBy2 = (Math.PI / 2);
                piBy2M5 = 85.0 * (Math.PI / 180);
                piBy12M5 = 75.0 * (Math.PI / 180);
                piBy3 = -(Math.PI / 3);
                piBy2M5N = -piBy2M5;
                piBy2N = -piBy2;
            }

            // For a projected reference, the six latitudes at longitude 0 are pushed through the
            // projection, and only the resulting y values are kept. This lets the band windows be
            // expressed in the polygon's own coordinates.
            if (sr.GetCoordinateSystemType() == SpatialReference.CSType.Projected)
            {
                PeCoordinateArray PeCoordArr = new PeCoordinateArray(6);
                PeCoordSysValue vpecsv = ((SpatialReferenceImpl)sr).m_peCoordSysVal;
                PeProjcs vprojpcs = (PeProjcs)(vpecsv == null ? null : vpecsv.m_peCoordSys);

                PeCoordArr.m_coords[0, 0] = 0; PeCoordArr.m_coords[0, 1] = piBy2;
                PeCoordArr.m_coords[1, 0] = 0; PeCoordArr.m_coords[1, 1] = piBy2M5;
                PeCoordArr.m_coords[2, 0] = 0; PeCoordArr.m_coords[2, 1] = piBy12M5;
                PeCoordArr.m_coords[3, 0] = 0; PeCoordArr.m_coords[3, 1] = piBy3;
                PeCoordArr.m_coords[4, 0] = 0; PeCoordArr.m_coords[4, 1] = piBy2M5N;
                PeCoordArr.m_coords[5, 0] = 0; PeCoordArr.m_coords[5, 1] = piBy2N;

                // geogToProj must report all 6 points converted; this is checked only in debug
                // builds, so a failed conversion silently leaves whatever values the array then
                // holds.
                var ok = (byte)(PeCSTransformations.geogToProj(vprojpcs, 6, PeCoordArr.m_coords) == 6 ? 1 : 0);
                System.Diagnostics.Debug.Assert(ok != 0);

                piBy2 = PeCoordArr.m_coords[0, 1];
                piBy2M5 = PeCoordArr.m_coords[1, 1];
                piBy12M5 = PeCoordArr.m_coords[2, 1];
                piBy3 = PeCoordArr.m_coords[3, 1];
                piBy2M5N = PeCoordArr.m_coords[4, 1];
                piBy2N = PeCoordArr.m_coords[5, 1];
            }
            
                
                Envelope2D env = new Envelope2D();

                #region shapePreserving equalAreaTransformation
                simplePolygon.QueryEnvelope(ref env);
                Envelope2D pannableExtent = ((SpatialReferenceImpl)sr)._GetPannableExtent();
                
                double pannableWidth = (pannableExtent.xmax - pannableExtent.xmin);
                // Strip width is two thirds of the pannable extent; for a 360-wide extent each
                // strip spans 240 units.
                double sw = pannableWidth * 0.6666666666666666;

                // Example: for a polygon envelope from -170 to 170, the width is 340, so the first
                // strip starts at -173.4.
                double xmin = env.xmin - (env.xmax - env.xmin) * 0.01;//start 1% west of env.xmin

                double shapePreservingAreaPannableResult = 0.0;
                Envelope2D Window = new Envelope2D();
                // Continuing that example with sw = 240, the strips are -173.4 to 66.6 and then
                // 66.6 to 170. The loop stops once a strip's xmax reaches env.xmax, because of the
                // Math.Min clamp.
                do
                {
                    Window.xmin = xmin;
                    Window.xmax = Math.Min(xmin + sw, env.xmax);

                    // The polar caps use _CalculatePannableSubAreaDensify, which refits an
                    // equal-area projection to the clipped piece, rather than the iterative edge
                    // correction used for the three inner bands.
                    Window.ymin = piBy2M5; Window.ymax = piBy2;
                    shapePreservingAreaPannableResult = _CalculatePannableSubAreaDensify(simplePolygon, Window, sr, gcs,
                        transformPcs2Gcs, progressTracker) + shapePreservingAreaPannableResult;

                    Window.ymin = piBy12M5; Window.ymax = piBy2M5;
                    shapePreservingAreaPannableResult = _CalculatePannableSubArea(simplePolygon, Window, sr, gcs,
                        transformPcs2Gcs, progressTracker) + shapePreservingAreaPannableResult;

                    Window.ymin = piBy3; Window.ymax = piBy12M5;
                    shapePreservingAreaPannableResult = _CalculatePannableSubArea(simplePolygon, Window, sr, gcs,
                        transformPcs2Gcs, progressTracker) + shapePreservingAreaPannableResult;

                    Window.ymin = piBy2M5N; Window.ymax = piBy3;
                    shapePreservingAreaPannableResult = _CalculatePannableSubArea(simplePolygon, Window, sr, gcs,
                        transformPcs2Gcs, progressTracker) + shapePreservingAreaPannableResult;

                    Window.ymin = piBy2N; Window.ymax = piBy2M5N;
                    shapePreservingAreaPannableResult = _CalculatePannableSubAreaDensify(simplePolygon, Window, sr, gcs,
                        transformPcs2Gcs, progressTracker) + shapePreservingAreaPannableResult;

                    // The next strip starts exactly where this one ended, so neighbouring strips
                    // share an edge and do not overlap.
                    xmin = Window.xmax;
                }
                while (Window.xmax < env.xmax);
                #endregion
                return shapePreservingAreaPannableResult;
            
           
        }

        /// <summary>
        /// Measures a polygon in a non-pannable reference by repeating the band-split helper with
        /// the densify step halved each time. It stops when the area is at most 1 in magnitude,
        /// when two successive results differ by no more than 1e-8 of the latest, or after four
        /// helper calls in total.
        /// </summary>
        double _ExecuteShapePreservingAreaNonPannable(Polygon simplePolygon, SpatialReference sr, SpatialReference gcs,
                                                      ProjectionTransformation transformPcs2Gcs,
                                                      ProgressTracker progressTracker)
        {
            OperatorClip opClip = (OperatorClip)OperatorFactoryLocal.GetInstance().GetOperator(
                                Operator.OperatorType.Clip);

            // The first densify step is one two-thousandth of the polygon's perimeter in its own
            // units.
            double densification = simplePolygon.CalculateLength2D()/2000.0;

            double returnValue;

            var nursematron = 0;
            double computedValue1, computedValue2;
            computedValue1 = _ExecuteShapePreservingAreaNonPannableHelper(simplePolygon, densification, gcs, transformPcs2Gcs, progressTracker);
            ++nursematron;
            double error;
            // Trace of the counter: it is 1 after the first call and becomes 2, 3 and 4 inside the
            // loop. The condition fails at 4, so the final step is perimeter/16000.
            do
            {
                ++nursematron;

                densification *= 0.5;
                computedValue2 = _ExecuteShapePreservingAreaNonPannableHelper(simplePolygon, densification, gcs, transformPcs2Gcs, progressTracker);
                error = Math.Abs(computedValue2 - computedValue1);
                computedValue1 = computedValue2;
            }
            // A result of magnitude 1 or less ends the loop at once, so tiny areas skip the
            // relative-error test.
            while ((Math.Abs(computedValue2) > 1.0)
                   && error > Math.Abs(computedValue2)*1e-08
                   && nursematron < 4
                );

            returnValue = computedValue2;
            return returnValue;
        }

        /// <summary>
        /// Densifies the polygon in its own units, projects it to the geographic system when a
        /// transform is supplied, then projects it again to an equal-area system centred on its
        /// geographic envelope. The planar area of that final polygon is returned.
        /// </summary>
        double _ExecuteShapePreservingAreaPannableHelper(Polygon polygon, double densification, SpatialReference gcs,
                                                         ProjectionTransformation transformPcs2Gcs,
                                                         ProgressTracker progressTracker)
        {
            Polygon pDenseGCS, pDensePCS2;

            OperatorFactoryLocal factory = OperatorFactoryLocal.GetInstance();
            OperatorDensifyByLength opDensityLength = (OperatorDensifyByLength)
                                                      factory.GetOperator(Operator.OperatorType.DensifyByLength);
            OperatorProject opProject = (OperatorProject)factory.GetOperator(Operator.OperatorType.Project);

            // Densifying before projection places extra vertices along each edge, so the curved
            // image of the edge in the equal-area system is followed more closely.
            pDensePCS2 = (Polygon)opDensityLength.Execute(polygon, densification, progressTracker);

            // A null transform means the input reference is already the geographic one, so the
            // densified polygon is used directly.
            if (transformPcs2Gcs != null)
                pDenseGCS = (Polygon)opProject.Execute(pDensePCS2, transformPcs2Gcs, progressTracker);
            else
                pDenseGCS = pDensePCS2;

            Envelope2D env = new Envelope2D();
            pDenseGCS.QueryEnvelope(ref env);
             // The projection is fitted to this piece's own extent, so a different equal-area
             // system is built on every call and for every densify step.
             SpatialReference eqAreaPCS = _GetEqualAreaPcsInstance(gcs, env);
            ProjectionTransformation transformGcs2Pcs =
                ProjectionTransformationImpl.CreateImpl((SpatialReferenceImpl)gcs,
                                                        (SpatialReferenceImpl)eqAreaPCS,
                                                        null);
            return ((Polygon)opProject.Execute(pDenseGCS, transformGcs2Pcs,
                                               progressTracker)).CalculateArea2D();
        }

        /// <summary>
        /// Band-split area for non-pannable references. The densified geographic polygon is clipped
        /// into three latitude bands: 75 to 90, -60 to 75 and -90 to -60. Each non-empty band is
        /// projected to an equal-area system fitted to that band's own envelope, and the band areas
        /// are added together.
        /// </summary>
        double _ExecuteShapePreservingAreaNonPannableHelper(Polygon polygon, double densification, SpatialReference gcs,
                                                            ProjectionTransformation transformPcs2Gcs,
                                                            ProgressTracker progressTracker)
        {
            Polygon pDenseGCS, pDensePCS;
            Polygon pTopPolygonPCS, pBottomPolygonPCS, pMidPolygonPCS;

            OperatorFactoryLocal factory = OperatorFactoryLocal.GetInstance();
            OperatorDensifyByLength opDensityLength = (OperatorDensifyByLength)
                                                      factory.GetOperator(Operator.OperatorType.DensifyByLength);
            OperatorProject opProject = (OperatorProject)factory.GetOperator(Operator.OperatorType.Project);
            OperatorClip opClip = (OperatorClip)factory.GetOperator(Operator.OperatorType.Clip);

            pDensePCS = (Polygon)opDensityLength.Execute(polygon, densification, progressTracker);

            if (transformPcs2Gcs != null)
                pDenseGCS = (Polygon)opProject.Execute(pDensePCS, transformPcs2Gcs, progressTracker);
            else
                pDenseGCS = pDensePCS;

            Envelope2D envGCS = new Envelope2D();
            pDenseGCS.QueryEnvelope( ref envGCS);

            // When the geographic unit factor is exactly 1, the degree band edges are scaled by
            // pi/180; otherwise the degree numbers are used unchanged as band edges.
            double gcsUnitToRadianFactor = ((SpatialReferenceImpl)gcs).GetUnit().GetUnitToBaseFactor();
            double gcsUnitToDegreeFactor;
            if (gcsUnitToRadianFactor == 1)
            {
                gcsUnitToDegreeFactor = 0.017453292519943295;//(Math.PI/180)
            }
            else
            {
                gcsUnitToDegreeFactor = 1;    
            }

            Envelope2D worldWindowEnvTop = new Envelope2D();
            Envelope2D worldWindowEnvMid = new Envelope2D();
            Envelope2D worldWindowEnvBottom = new Envelope2D();

            // Each band takes its x range from the polygon's geographic envelope and fixed
            // latitude limits; Normalize orders min and max.
            worldWindowEnvTop.xmin = envGCS.xmin;
            worldWindowEnvTop.ymin = (gcsUnitToDegreeFactor*75.0);
            worldWindowEnvTop.xmax = envGCS.xmax;
            worldWindowEnvTop.ymax = (gcsUnitToDegreeFactor*90.0);
            worldWindowEnvTop.Normalize();

            worldWindowEnvMid.xmin = envGCS.xmin;
            worldWindowEnvMid.ymin = (gcsUnitToDegreeFactor*-60.0);
            worldWindowEnvMid.xmax = envGCS.xmax;
            worldWindowEnvMid.ymax = (gcsUnitToDegreeFactor*75.0);
            worldWindowEnvMid.Normalize();

            worldWindowEnvBottom.xmin = envGCS.xmin;
            worldWindowEnvBottom.ymin = (gcsUnitToDegreeFactor*-90.0);
            worldWindowEnvBottom.xmax = envGCS.xmax;
            worldWindowEnvBottom.ymax = (gcsUnitToDegreeFactor*-60.0);
            worldWindowEnvBottom.Normalize();

            // Each band is widened in x only, by a value of 1% of its width, so the polygon's
            // extreme vertices on the envelope edges do not lie exactly on the clip boundary.
            worldWindowEnvTop.Inflate((worldWindowEnvTop.xmax - worldWindowEnvTop.xmin)*0.01, 0);
            worldWindowEnvMid.Inflate((worldWindowEnvMid.xmax - worldWindowEnvMid.xmin)*0.01, 0);
            worldWindowEnvBottom.Inflate((worldWindowEnvBottom.xmax - worldWindowEnvBottom.xmin)*0.01, 0);
            double returnValue = 0;
            // The clip runs in the geographic system, so the pieces are still geographic despite
            // the PCS in their variable names.
            pTopPolygonPCS = (Polygon)opClip.Execute(pDenseGCS, worldWindowEnvTop, gcs, progressTracker);
            if (pTopPolygonPCS != null && !pTopPolygonPCS.IsEmpty())
            {
                Envelope2D env = new Envelope2D();
                pTopPolygonPCS.QueryEnvelope(ref env);
                // An equal-area system is built from this band piece's envelope, so, for example,
                // a piece lying wholly north of 75 degrees gets the azimuthal projection.
                SpatialReference eqAreaPcs1 = _GetEqualAreaPcsInstance(gcs, env);
                ProjectionTransformation transformGcs2Pcs1 = ProjectionTransformation.CreateEx(gcs, eqAreaPcs1, null);
                returnValue =
                    ((Polygon)opProject.Execute(pTopPolygonPCS, transformGcs2Pcs1, progressTracker)).CalculateArea2D
                    () + 0;
            }

            //////////////////////////////////////////////////////////////////////

            pMidPolygonPCS = (Polygon)opClip.Execute(pDenseGCS, worldWindowEnvMid, gcs, progressTracker);
            if (pMidPolygonPCS != null && !pMidPolygonPCS.IsEmpty())
            {
                Envelope2D env = new Envelope2D();
                pMidPolygonPCS.QueryEnvelope(ref env);
                SpatialReference eqAreaPcs2 = _GetEqualAreaPcsInstance(gcs, env);
                ProjectionTransformation transformGcs2Pcs2 = ProjectionTransformation.CreateEx(gcs, eqAreaPcs2, null);
                returnValue = ((Polygon)opProject.Execute(pMidPolygonPCS, transformGcs2Pcs2, progressTracker)).
                      CalculateArea2D() + returnValue;
            }

            /////////////////////////////////////////////////////////////////////

            pBottomPolygonPCS = (Polygon)opClip.Execute(pDenseGCS, worldWindowEnvBottom, gcs, progressTracker);
            if (pBottomPolygonPCS != null && !pBottomPolygonPCS.IsEmpty())
            {
                Envelope2D env = new Envelope2D();
                pBottomPolygonPCS.QueryEnvelope(ref env);
                SpatialReference eqAreaPcs3 = _GetEqualAreaPcsInstance(gcs, env);
                ProjectionTransformation transformGcs2Pcs3 =
                    ProjectionTransformationImpl.CreateImpl((SpatialReferenceImpl)gcs,
                                                            (SpatialReferenceImpl)eqAreaPcs3,
                                                            null);
                returnValue =
                    ((Polygon)opProject.Execute(pBottomPolygonPCS, transformGcs2Pcs3, progressTracker)).CalculateArea2D
                    () + returnValue;
            }

            return returnValue;
        }

        /// <summary>
        /// Area by adaptive edge correction. The polygon is taken into the geographic system and
        /// then projected into one equal-area system fitted to its envelope, whose planar area
        /// gives a first value. Each edge is then treated as straight in longitude and latitude.
        /// Its midpoints are projected recursively, and the signed area between each projected
        /// chord and the projected midpoint is added. An edge is subdivided while a piece exceeds
        /// 1e-10 of the planar area, plus cExtraSplits forced levels.
        /// </summary>
        double _ExecuteIterativeApproach(Polygon polygon, SpatialReference sr, SpatialReference gcs,
                                         ProjectionTransformation transformPcs2Gcs, int cExtraSplits,
                                         ProgressTracker progressTracker)
        {
            int iStack, iSplitStack;
            Polygon geoPolyIn;
            int cSplits, procress_counter;
            double d, geodesicArea;
            int i, cPartSubEnd;

            PeCoordinateArray pca;
            int iPart;
            double current_progress;
            int cPartSubStart, cPartEndGeoPolyIn;
            StackStruct[] stackArray;
            int count;

            OperatorProject opProject =
                (OperatorProject)OperatorFactoryLocal.GetInstance().GetOperator(Operator.OperatorType.Project);

            // Without a transform, the input polygon itself is taken as geographic.
            if (transformPcs2Gcs != null)
                geoPolyIn = (Polygon)opProject.Execute(polygon, transformPcs2Gcs, progressTracker);
            else
                geoPolyIn = polygon;

            System.Diagnostics.Debug.Assert(geoPolyIn.CalculateArea2D() >= 0.0);

            Envelope2D env = new Envelope2D();
            geoPolyIn.QueryEnvelope(ref env);
            SpatialReference eqAreaSR = _GetEqualAreaPcsInstance(gcs, env);
            ProjectionTransformation transformGcs2PcsEq = ProjectionTransformation.CreateEx(gcs, eqAreaSR, null);

            // polyTest is the straight-chord image of the polygon in the equal-area system; its
            // area, curr_result, is what the edge corrections adjust.
            Polygon polyTest = (Polygon)opProject.Execute(geoPolyIn, transformGcs2PcsEq, progressTracker);
            System.Diagnostics.Debug.Assert(polyTest.CalculateArea2D() >= 0.0);

            // The vertices are also projected as a multipoint to get each vertex's equal-area
            // position. The index arithmetic below requires that both streams hold the same number
            // of points in the same order.
            MultiPoint multiPntsGcs2Pcs = new MultiPoint();
            multiPntsGcs2Pcs.Add(geoPolyIn, 0, -1);
            MultiPoint multiPntsPCS = (MultiPoint)opProject.Execute(multiPntsGcs2Pcs, transformGcs2PcsEq,
                                                                    progressTracker);
            var ok = (byte)(multiPntsPCS.GetPointCount() == geoPolyIn.GetPointCount() ? 1 : 0);
            System.Diagnostics.Debug.Assert(ok != 0);

            // Both position streams store x and y interleaved, so vertex k sits at offsets 2k and
            // 2k+1.
            AttributeStreamOfDbl pt2EqArArRef =
                (AttributeStreamOfDbl)
                ((MultiVertexGeometryImpl)multiPntsPCS._GetImpl()).GetAttributeStreamRef(
                    VertexDescription.Semantics.POSITION);
            AttributeStreamOfDbl pt2Ref =
                (AttributeStreamOfDbl)
                ((MultiVertexGeometryImpl)geoPolyIn._GetImpl()).GetAttributeStreamRef(
                    VertexDescription.Semantics.POSITION);

            count = 0;
            pca = new PeCoordinateArray(1);
            // The explicit stack holds at most 40 entries; overflow is only asserted in debug
            // builds.
            stackArray = new StackStruct[40];
            int[] cSplitsArray = new int[40];
            StackStruct ssTop = new StackStruct();
            StackStruct ssBtm = new StackStruct();
            double yTemp;

            PeProjcs prjCS = (PeProjcs)(((SpatialReferenceImpl)eqAreaSR).GetPECoordSys());

            procress_counter = 0;
            double curr_result = polyTest.CalculateArea2D();
            geodesicArea = 0.0;

            System.Diagnostics.Debug.Assert(curr_result > 0.0);
            // The split tolerance is relative: for a planar area of 1e12 square units, a
            // correction piece must exceed 100 to force a split.
            double dblErrTol = Math.Abs(curr_result)*1.0E-10;
            int part_count = geoPolyIn.GetPathCount();
            Point2D end_pt1;
            Point2D iterate_pt2Temp, iterate_pt2, iterate_pt1, dPoint2D;
            Point2D end_pt2; 
            iterate_pt2Temp = new Point2D();
            dPoint2D = new Point2D();
            iterate_pt1 = new Point2D();
            iterate_pt2 = new Point2D();
            end_pt1 = new Point2D();
            end_pt2 = new Point2D();


            // Parts are walked using path starts and ends; each part's end is the next part's
            // start.
            cPartSubStart = geoPolyIn.GetPathStart(0);
            iPart = 0;

            if (0 < part_count)
            {
                // for each part 
                do
                {
                    cPartEndGeoPolyIn = geoPolyIn.GetPathEnd(iPart);
                    // The first segment of each part runs from the part's last vertex to its
                    // first, so the closing edge is handled without a special case.
                    pt2EqArArRef.Read(cPartEndGeoPolyIn*2 - 2, ref iterate_pt1); // previous point in part;
                    pt2Ref.Read(cPartEndGeoPolyIn*2 - 2, ref end_pt1);
                    cPartSubEnd = cPartEndGeoPolyIn;
                    i = cPartSubStart;
                    if (cPartSubStart < cPartSubEnd)
                    {
                        do
                        {
                            // iterate_pt2 and end_pt2 are the same vertex in the equal-area and
                            // geographic streams, and iterate_pt1 and end_pt1 are the previous
                            // vertex.
                            pt2EqArArRef.Read(i*2, ref iterate_pt2); // end point in segment;
                            pt2Ref.Read(i*2, ref end_pt2);
                            // ssTop is the segment start at factor 0, and ssBtm is the segment end
                            // at factor 1. The stack starts with the end entry at index 0, and
                            // iSplitStack always trails iStack by one.
                            ssTop.SetValues(0, iterate_pt1);
                            ssBtm.SetValues(1, iterate_pt2);
                            cSplits = cExtraSplits;
                            stackArray[0] = ssBtm;
                            cSplitsArray[0] = cExtraSplits;
                            iStack = 0;
                            iSplitStack = -1;
                            do
                            {
                                // Progress is reported when the counter is a multiple of 1000,
                                // starting with the very first step, and a refusal from the
                                // tracker aborts with user_canceled.
                                if ((procress_counter - (procress_counter/1000)*1000) == 0)
                                    if (progressTracker != null && !progressTracker.Progress(-1, -1))
                                        throw new GeometryException(GeometryException.Reason.user_canceled);
                                procress_counter++;
                                // The midpoint is taken in factor space and then mapped linearly
                                // between the geographic endpoints. For example, factors 0 and 0.5
                                // give 0.25, a quarter of the way along the geographic edge.
                                current_progress = (ssBtm.m_factor + ssTop.m_factor)*0.5;
                                dPoint2D.x = (end_pt2.x - end_pt1.x)*current_progress + end_pt1.x;
                                yTemp = (end_pt2.y - end_pt1.y)*current_progress + end_pt1.y;
                                dPoint2D.y = yTemp;
                                pca.Set(0, 0, dPoint2D.x);
                                pca.Set(0, 1, yTemp);
                                // A single point is projected straight into the equal-area system
                                // through the projection engine.
                                var ok1 =
                                    (byte)
                                    (PeCSTransformations.geogToProj(prjCS, 1, pca.op_Implicit()) == 1 ? 1 : 0);
                                System.Diagnostics.Debug.Assert(ok1 != 0);
                                iterate_pt2Temp.x = pca.Get(0, 0);
                                iterate_pt2Temp.y = pca.Get(0, 1);
                                // d is the chord length between the two current equal-area points
                                // times half the negated Offset of the projected midpoint from
                                // that chord, so its sign depends on the side of the chord the
                                // midpoint lies on.
                                double dOffset = -iterate_pt2Temp.Offset(ssTop.m_pEqAr, ssBtm.m_pEqAr);
                                d = Point2D.Distance(ssTop.m_pEqAr, ssBtm.m_pEqAr)*(dOffset*0.5);
                                var ok2 = (byte)(!NumberUtils.IsNaN(d) ? 1 : 0);
                                System.Diagnostics.Debug.Assert(ok2 != 0);
                                ++count;
                                // Every d is added, including the ones that stop a split, so each
                                // level's triangle contributes once.
                                geodesicArea = d + geodesicArea;
                                // Pop case: the piece is within tolerance and either exactly zero
                                // or out of forced splits. Reaching index 0 means the whole
                                // segment is done.
                                if (!(Math.Abs(d) > dblErrTol))
                                {
                                    if (!(Math.Abs(d) > 0.0) || cSplits <= 0)
                                    {
                                        if (iStack == 0)
                                            break;
                                        // After a pop, the finished right end becomes the new left
                                        // end, and the next pending right end and its split budget
                                        // come off the stack.
                                        ssTop = ssBtm;
                                        iStack--;
                                        iSplitStack--;
                                        ssBtm = stackArray[iStack];
                                        cSplits = cSplitsArray[iStack];
                                        continue;
                                    }
                                }
                                // Split case: the projected midpoint becomes the right end of the
                                // left half, and the previous right end stays below it on the
                                // stack for later.
                                ssBtm.SetValues(current_progress, iterate_pt2Temp);
                                iStack++;
                                iSplitStack++;
                                stackArray[iStack] = ssBtm;
                                // The depth check runs after the write, so it only flags an
                                // overflow that has already happened.
                                var ok3 = (byte)(iStack < 40 ? 1 : 0);
                                System.Diagnostics.Debug.Assert(ok3 != 0);

                                // A split caused only by the forced budget spends one unit of that
                                // budget, which is recorded for both the parent and the new entry.
                                if (Math.Abs(d) <= dblErrTol)
                                {
                                    --cSplits;
                                    cSplitsArray[iSplitStack] = cSplits;
                                    cSplitsArray[iStack] = cSplits;
                                }
                                else
                                {
                                    // A split caused by a large d keeps the budget of the entry
                                    // that was on top before the push.
                                    cSplits = cSplitsArray[iSplitStack];
                                    cSplitsArray[iStack] = cSplits;
                                }
                            } while (iStack >= 0);
                            ++i;
                            // The current vertex becomes the start of the next segment in both
                            // coordinate sets.
                            iterate_pt1.SetCoords(iterate_pt2); //start new line segment;
                            end_pt1.SetCoords(end_pt2);
                        } while (i < cPartEndGeoPolyIn);
                    }
                    ++iPart;
                    cPartSubStart = cPartEndGeoPolyIn;
                } while (iPart < part_count);
            }

            // The total is the planar chord area plus all the signed midpoint corrections.
            return (geodesicArea + curr_result);
        }

        /// <summary>
        /// Area of one band window for the three inner bands. It clips in the input reference,
        /// densifies so no segment is longer than a coarse limit, shifts the piece into the
        /// pannable extent, and then runs the iterative correction. The correction starts with no
        /// forced splits and adds one forced level at a time until results agree, with at most six
        /// more runs.
        /// </summary>
        double _CalculatePannableSubArea(Polygon simplePolygon, Envelope2D clipWindow, SpatialReference sr,
                                         SpatialReference gcs, ProjectionTransformation transformPcs2Gcs,
                                         ProgressTracker progressTracker)
        {
            Polygon clippedPolygonPcs;
            double returnValue;
            byte ok1;
            byte ok2;
            OperatorFactoryLocal factory = OperatorFactoryLocal.GetInstance();
            OperatorClip opClip = (OperatorClip)factory.GetOperator(Operator.OperatorType.Clip);
            // The non-negative area checks run only in debug builds.
            ok1 = (byte)(simplePolygon.CalculateArea2D() >= 0.0 ? 1 : 0);
            System.Diagnostics.Debug.Assert(ok1 != 0);
            clippedPolygonPcs = (Polygon)opClip.Execute(simplePolygon, clipWindow, sr, progressTracker);
            ok2 = (byte)(clippedPolygonPcs.CalculateArea2D() >= 0.0 ? 1 : 0);
            System.Diagnostics.Debug.Assert(ok2 != 0);

            double len, projLen, pcsToMetersFactor, segmentLength_MetersOrDegrees;
            len = clippedPolygonPcs.CalculateLength2D();
            // projLen counts coarse pieces of perimeter: 0.1745 radians for geographic references
            // and 1,000,000 base units otherwise.
            pcsToMetersFactor = sr.GetUnit().GetUnitToBaseFactor();
            if (sr.GetCoordinateSystemType() == SpatialReference.CSType.Geographic)
                projLen = len*pcsToMetersFactor/0.17453292519943295;
            else
                projLen = len*pcsToMetersFactor/1000000;

            double _SegmentLength_Meters_Potential = 1.0;

            // if necessary densify the clippedPolygon 
            if (projLen > _SegmentLength_Meters_Potential)
            {
                OperatorDensifyByLength opDensityLength =
                    (OperatorDensifyByLength)factory.GetOperator(Operator.OperatorType.DensifyByLength);
                segmentLength_MetersOrDegrees = len/Math.Ceiling(projLen);
                clippedPolygonPcs =
                    (Polygon)opDensityLength.Execute(clippedPolygonPcs, segmentLength_MetersOrDegrees, progressTracker);
            }
            returnValue = 0.0;

            // Empty clips add nothing, and returnValue stays 0.
            if (clippedPolygonPcs != null && !clippedPolygonPcs.IsEmpty())
            {
                _NormalizeX(clippedPolygonPcs, sr);
                double currentResult, errorEstimate;
                currentResult = _ExecuteIterativeApproach(clippedPolygonPcs, sr, gcs, transformPcs2Gcs, 0, progressTracker);

                int count = 0;
                // Each run raises cExtraSplits by one. With the count bound of 6, the split levels
                // 1 through 6 can be tried after the first run at 0.
                do
                {
                    ++count;
                    returnValue = _ExecuteIterativeApproach(clippedPolygonPcs, sr, gcs, transformPcs2Gcs, count, progressTracker);

                    errorEstimate = Math.Abs(returnValue - currentResult);
                    currentResult = returnValue;
                } while ((Math.Abs(returnValue) > 1.0)
                         && errorEstimate > Math.Abs(returnValue)*1e-08
                         && count < 6);
            }

            return returnValue;
        }

        /// <summary>
        /// Area of a polar cap window. It clips in the input reference, shifts the piece into the
        /// pannable extent, and then repeats the densify-and-project helper, halving the densify
        /// step until results agree.
        /// </summary>
        double _CalculatePannableSubAreaDensify(Polygon simplePolygon, Envelope2D clipWindow, SpatialReference sr,
                                                SpatialReference gcs, ProjectionTransformation transformPcs2Gcs,
                                                ProgressTracker progressTracker)
        {
            double returnValue = 0.0;
            OperatorFactory factory = OperatorFactoryLocal.GetInstance();
            OperatorClip opClip = (OperatorClip)factory.GetOperator(Operator.OperatorType.Clip);

            // Unlike _CalculatePannableSubArea, there is no null check on the clip result here,
            // only an emptiness check.
            Polygon clippedPolygonPcs =
                (Polygon)opClip.Execute(simplePolygon, clipWindow, sr, progressTracker);
            if (!clippedPolygonPcs.IsEmpty())
            {
                _NormalizeX(clippedPolygonPcs, sr);

                // Calculate shape-preserving area.
                double densification = clippedPolygonPcs.CalculateLength2D()/2000.0;
                int count;
                // The first step is perimeter/2000. The count bound of 4 allows up to four
                // halvings after it, ending at perimeter/32000.
                double currentResult = _ExecuteShapePreservingAreaPannableHelper(clippedPolygonPcs, densification,
                                                                                 gcs, transformPcs2Gcs, progressTracker);
                count = 0;
                double errorEstimate;
                do
                {
                    ++count;

                    densification *= 0.5;
                    returnValue =
                        _ExecuteShapePreservingAreaPannableHelper(clippedPolygonPcs, densification, gcs,
                                                                  transformPcs2Gcs, progressTracker);
                    errorEstimate = Math.Abs(returnValue - currentResult);
                    currentResult = returnValue;
                }
                while ((Math.Abs(returnValue) > 1.0)
                       && errorEstimate > Math.Abs(returnValue)*1e-08
                       && count < 4
                    );
            }

            return returnValue;
        }

        /// <summary>
        /// Create local custom PCS coordinate system for equal area shape preserving transformation
        /// </summary>
        /// <param name="gcs">spatialReference</param>
        /// <param name="envelope">envelope</param>
        SpatialReference _GetEqualAreaPcsInstance(SpatialReference gcs, Envelope2D envelope)
        {


            // All 16 parameter slots start null; only the slots filled below are used by
            // PeProjcs.fromArgs.
            PeParameter[] prjParams = new PeParameter[16];
            const int M = 16;
            for (int i = 0; i < M; i++)
                prjParams[i] = null;

            double xMid, yMid, xRange, yRange;
            double gcsUnitToRadianFactor = ((SpatialReferenceImpl)gcs).GetUnit().GetUnitToBaseFactor();

            PeLinunit meters = PeFactory.linunit(PE_LINUNIT_METER);
            PeCoordSysValue vpecsv = ((SpatialReferenceImpl)gcs).m_peCoordSysVal;
            // The geographic coordinate system is cloned, so the new projected system does not
            // share the spatial reference's own object.
            PeGeogcs vgeogcs = (PeGeogcs)((PeObject)(vpecsv == null ? null : vpecsv.m_peCoordSys)).clone();

            xRange = envelope.xmax - envelope.xmin;
            // Centre values are converted to radians by the unit factor. For an envelope from 10
            // to 30 in degree units, the central meridian is 20 degrees expressed in radians.
            xMid = gcsUnitToRadianFactor * (envelope.xmin + xRange * .5);
            prjParams[2] = PeParameter.fromArgs("Central_Meridian", xMid); // M_PROJ_PARAM_CENTRAL_MERID 

            yRange = envelope.ymax - envelope.ymin;
            yMid = gcsUnitToRadianFactor * (envelope.ymin + yRange * .5);
            prjParams[6] = PeParameter.fromArgs("Latitude_of_Origin", yMid);

            prjParams[0] = PeParameter.fromArgs("False_Easting", 0.0);
            prjParams[1] = PeParameter.fromArgs("False_Northing", 0.0);

            PeProjection projAlgo;
            // An envelope lying wholly at or north of 75 degrees, or wholly at or south of -60
            // degrees, gets the azimuthal equal-area algorithm.
            if (envelope.ymin*gcsUnitToRadianFactor >= (75.0*(Math.PI/180.0)) ||
                envelope.ymax*gcsUnitToRadianFactor <= (-60.0*(Math.PI/180.0)))
            {
                //LAEA for polar regions
                projAlgo = PeFactory.projection(PE_PRJ_LAMBERT_AZIMUTHAL_EQUAL_AREA);
            }
            else
            {
                // An envelope touching or crossing the equator, tested in raw units, gets the
                // cylindrical equal-area algorithm. Its single standard parallel sits two thirds
                // of the way up: for -10 to 20 it is 10.
                if (envelope.ymin <= 0 && envelope.ymax >= 0)
                {
                    //CEA
                    double yRange1 = envelope.ymax - envelope.ymin;
                    prjParams[3] =
                        PeParameter.fromArgs(
                            "Standard_Parallel_1",
                            gcsUnitToRadianFactor * (envelope.ymin + yRange1 * .66666666666666663));
                    projAlgo = PeFactory.projection(PE_PRJ_CYLINDRICAL_EQUAL_AREA);
                }
                else
                {
                    //Albers
                    double yRange2 = envelope.ymax - envelope.ymin;
                    // Otherwise the Albers algorithm is used, with standard parallels at one third
                    // and two thirds of the latitude range: for 30 to 60 they are 40 and 50.
                    prjParams[3] =
                        PeParameter.fromArgs(
                            "Standard_Parallel_1",
                            gcsUnitToRadianFactor * (envelope.ymin + yRange2 * .33333333333333331));
                    double yRange3 = envelope.ymax - envelope.ymin;
                    prjParams[4] =
                        PeParameter.fromArgs(
                            "Standard_Parallel_2",
                            gcsUnitToRadianFactor * (envelope.ymin + yRange3 * .66666666666666663));

                    projAlgo = PeFactory.projection(PE_PRJ_ALBERS);
                }
            }

            // The result uses meters as its linear unit and integer-64 precision, so projected
            // areas come out in square meters.
            var vprojpcs = new AutoPECoordSys(PeProjcs.fromArgs("EqualAreaPCS", vgeogcs, projAlgo, prjParams, meters));
            return SpatialReferenceImpl.CreateImpl(vprojpcs.op_Implicit(), null,
                                                   SpatialReferencePrecisionDescriptor.Precision.enumInteger64);
        }

        //Adjust polygon x-based on SpatialReference.
        void _NormalizeX(Polygon polygon, SpatialReference sr)
        {
            Transformation2D trMat;
            double xOffset;
            Envelope2D envPath = new Envelope2D();

            // _NormalizeX translates the polygon only in x, and only when its envelope is not
            // wholly inside the pannable extent.
            polygon.QueryEnvelope(ref envPath); // Get the raw extents
            Envelope2D fullExtentCoord = ((SpatialReferenceImpl)sr)._GetPannableExtent();

            if (!fullExtentCoord.Contains(envPath))
            {
                // The shift moves the envelope's x centre onto the extent's x centre. Example: an
                // extent from -180 to 180 and an envelope from 170 to 200 give an offset of -185,
                // so the envelope becomes -15 to 15.
                xOffset = (1.0*(fullExtentCoord.xmax + fullExtentCoord.xmin)*0.5 -
                           (envPath.xmax + envPath.xmin)*0.5);

                trMat = new Transformation2D();
                trMat.xx = 1.0;
                trMat.xy = 0.0;
                trMat.xd = xOffset;
                trMat.yx = 0.0;
                trMat.yy = 1.0;
                trMat.yd = 0.0;

                polygon.ApplyTransformation(trMat);
            }
        }

        /// <summary>
        /// Hands the operator factory to the base class; no other state is set up.
        /// </summary>
        public OperatorShapePreservingAreaLocal(OperatorFactory engine) : base(engine)
        {   
        }
        /// <summary>
        /// Computes the shape preserving area of a <see cref="Geometry"/>.
        /// </summary>
        /// <param name="geom"><see cref="Geometry"/> to calculate shape preserving area.</param>
        /// <param name="sr"><see cref="ESRI.ArcGIS.Geometry.SpatialReference"/> to apply when calculating shape preserving area.</param>
        /// <param name="progressTracker"><see cref="Operator.ProgressTracker"/> to track progress of long operation
        /// and cancel long operation if requested.</param>
        public override double Execute ( Geometry geom, SpatialReference sr, ProgressTracker  progressTracker)
        {
            // A single geometry is wrapped in a one-item cursor, so it takes the same path as a
            // batch, and the first result is returned.
            GeometryCursor geometryCursor = new SimpleGeometryCursor(geom);
            return Execute(geometryCursor, sr, progressTracker)[0];
        }
        /// <summary>
        /// Computes the shape preserving area of all OGC simple areas in a cursor.
        /// </summary>
        /// <param name="geoms"><see cref="ESRI.ArcGIS.Geometry.GeometryCursor"/> to calculate shape preserving area on all OGC simple areas.</param>
        /// <param name="sr"><see cref="ESRI.ArcGIS.Geometry.SpatialReference"/> to apply when calculating shape preserving area.</param>
        /// <param name="progressTracker"><see cref="Operator.ProgressTracker"/> to track progress of long operation
        /// and cancel long operation if requested.</param>
        public override double[] Execute ( GeometryCursor geoms, SpatialReference sr, ProgressTracker  progressTracker)
        {
            // Returns one area per cursor item, in cursor order. Empty geometries, geometries of
            // dimension below 2, and geometries that simplify to nothing all yield 0.
            if (geoms == null)
                return null;

            Geometry delGeom;

            DynamicArray<double> ret;
            int cptsRet;
            int count;

            SpatialReference geographicCS;
            ProjectionTransformation transformPcs2Gcs = null;
            OperatorSimplify opSimplify = (OperatorSimplify)OperatorFactoryLocal.GetInstance().GetOperator(
                Operator.OperatorType.Simplify);

            
            // The geographic system is found once for the whole batch. A transform is created only
            // when sr is not that same object, and helpers treat a null transform as already
            // geographic.
            geographicCS = sr.GetGCS();
            if (ReferenceEquals(geographicCS, sr) == false)
            {
                transformPcs2Gcs = ProjectionTransformationImpl.CreateImpl((SpatialReferenceImpl)sr,
                                                                           (SpatialReferenceImpl)geographicCS, null);
            }

            cptsRet = 0;
            ret = new DynamicArray<double>(100);

            for (delGeom = geoms.Next(); delGeom != null; delGeom = geoms.Next())
            {
                if (progressTracker != null)
                    if (!progressTracker.Progress(-1, -1))
                        throw new GeometryException(GeometryException.Reason.user_canceled);
                // The count rises for every item, including zero-area ones, so output indices
                // match cursor order.
                ++cptsRet;

                if (delGeom.IsEmpty())
                    ret.Add(0.0);
                else
                {
                    if (delGeom.GetDimension() < 2)
                        ret.Add(0.0);
                    else
                    {
                        // Forced simplification is applied before measuring, and the result is
                        // cast to Polygon.
                        Polygon outputGeometry =
                            (Polygon)opSimplify.Execute(delGeom, sr, true, progressTracker);
                        if (outputGeometry.IsEmpty())
                            ret.Add(0.0);
                        else if (((SpatialReferenceImpl)sr).IsPannable())
                            ret.Add(_ExecuteShapePreservingAreaPannable(outputGeometry, sr, geographicCS,
                                                                        transformPcs2Gcs, progressTracker));
                        else
                            ret.Add(_ExecuteShapePreservingAreaNonPannable(outputGeometry, sr, geographicCS,
                                                                           transformPcs2Gcs, progressTracker));

                    }
                }
            } 

            // The dynamic array is copied into an exact-size result array.
            double[] returnValue = new double[cptsRet];
            for (count = 0; count < cptsRet; count++)
                returnValue[count] = ret.Get(count); 
            return returnValue;
        }
        /// <summary>
        /// A stack entry for the edge subdivision in _ExecuteIterativeApproach: a position along
        /// the segment from 0 to 1, and that position's point in the equal-area system.
        /// </summary>
        private struct StackStruct
        {
             public Point2D m_pEqAr;
            public double m_factor;

            /// <summary>
            /// Coordinates are copied one by one into m_pEqAr, so the entry keeps its own values
            /// after the caller's point is reused.
            /// </summary>
            public void SetValues(double factor, Point2D pEqAr)
            {
                m_factor = factor;
                Point2D tmp = pEqAr;
                m_pEqAr.x = tmp.x; m_pEqAr.y = tmp.y;
            }
        };
    }
}
