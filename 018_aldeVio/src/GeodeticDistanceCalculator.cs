/*
 * Finds the smallest geodetic distance between two geometries on the spheroid of the input spatial
 * reference's geographic coordinate system (GCS). The constructor reads the spheroid's semi-major
 * axis and flattening once and keeps them with the GCS unit factor. Calculate passes each geometry
 * through FoldInto360Range and, for a projected input, projects it into that GCS. It then runs a
 * brute-force search that measures only multipoint pairs and returns Double.MaxValue for any other
 * pair. The search compares points pairwise, skips outer points whose distance to the inner set's
 * envelope already exceeds the best found, and stops at the first zero distance.
 */
using System;

namespace aldeVio
{
    class GeodeticDistanceCalculator
    {
        private double m_a;
        private double m_eSquared;
        private double m_rpu;
        private double m_envelopePercentageGrowth;
        private double m_tolerance;
        private SpatialReferenceImpl m_inputSR;
        private SpatialReferenceImpl m_inputGCS;
        private ProjectionTransformation m_transformPcs2Gcs;
        private GeodeticCurve.Type m_curveType;
        private ProgressTracker m_progressTracker;
        private Transformation2D m_scaleToRadians;
        private Transformation2D m_scaleToDegrees;

        /// <summary>
        /// Folding runs first, in the input reference. For a projected input, a transformation to
        /// m_inputGCS is built on each call and applied. A geographic input is returned after
        /// folding only.
        /// </summary>
        private Geometry _NormalizeAndProject(Geometry geometry)
        {
            OperatorProject operatorProject = (OperatorProject)OperatorFactoryLocal.GetInstance().GetOperator(Operator.OperatorType.Project);
            geometry = operatorProject.FoldInto360Range(geometry, this.m_inputSR);
            if (this.m_inputSR.GetCoordinateSystemType() == SpatialReference.CSType.Projected)
            {
                SpatialReference spatialReference = this.m_inputGCS;
                ProjectionTransformation projectionTransformation = ProjectionTransformationImpl.CreateImpl(this.m_inputSR, (SpatialReferenceImpl)spatialReference, null);
                geometry = operatorProject.Execute(geometry, projectionTransformation, this.m_progressTracker);
            }
            return geometry;
        }

        /// <summary>
        /// The set with more points becomes the outer loop and the other becomes the inner set,
        /// whose envelope is used for pruning; on equal counts geometryB is outer. Example: 3
        /// points in A and 10 in B put B's points in the outer loop and test them against A's
        /// envelope.
        /// </summary>
        private double _ExecuteBruteForce(Geometry geometryA, Geometry geometryB)
        {
            double distance;
            Envelope2D envelopeA = new Envelope2D();
            geometryA.QueryEnvelope(ref envelopeA);
            Envelope2D envelopeB = new Envelope2D();
            geometryB.QueryEnvelope(ref envelopeB);
            bool geometriesAreDisjoint = !envelopeA.IsIntersecting(envelopeB);
            if (geometryA.GetGeometryType() != Geometry.GeometryType.enumMultiPoint || geometryB.GetGeometryType() != Geometry.GeometryType.enumMultiPoint)
            {
                return Double.MaxValue;
            }
            if (((MultiPoint)geometryA).GetPointCount() <= ((MultiPoint)geometryB).GetPointCount())
            {
                distance = this._BruteForceMultiPointMultiPointGCS((MultiPoint)geometryB, (MultiPoint)geometryA, geometriesAreDisjoint, this.m_tolerance);
            }
            else
            {
                distance = this._BruteForceMultiPointMultiPointGCS((MultiPoint)geometryA, (MultiPoint)geometryB, geometriesAreDisjoint, this.m_tolerance);
            }
            return distance;
        }

        /// <summary>
        /// Before the inner loop for an outer point, that point's geodetic distance to geometryB's
        /// envelope is compared with the best distance so far, and the point is skipped when it is
        /// larger. With a single point in geometryB the envelope is that point, so the test is
        /// skipped and the distance is computed directly.
        /// </summary>
        private double _BruteForceMultiPointMultiPointGCS(MultiPoint geometryA, MultiPoint geometryB, bool geometriesAreDisjoint, double tolerance)
        {
            ESRI.ArcGIS.PE.PeDouble peDouble = new ESRI.ArcGIS.PE.PeDouble();
            double minDistance = Double.MaxValue;
            MultiPointImpl multiPointImplA = (MultiPointImpl)geometryA._GetImpl();
            MultiPointImpl multiPointImplB = (MultiPointImpl)geometryB._GetImpl();
            Envelope2D envelopeB = new Envelope2D();
            geometryB.QueryEnvelope(ref envelopeB);
            int pointCountA = multiPointImplA.GetPointCount();
            int pointCountB = multiPointImplB.GetPointCount();
            for (int indexA = 0; indexA < pointCountA; indexA++)
            {
                Point2D pointA = multiPointImplA.GetXY(indexA);
                // The envelope test must see pointA before the scaling below, because envelopeB is
                // in unscaled units and the helper applies m_rpu itself; scaling first would apply
                // it twice.
                if (pointCountB <= 1 || !(this._EnvelopePointGeodeticDistance(ref envelopeB, ref pointA) > minDistance))
                {
                    pointA.x = pointA.x * this.m_rpu;
                    pointA.y = pointA.y * this.m_rpu;
                    for (int indexB = 0; indexB < pointCountB; indexB++)
                    {
                        Point2D pointB = multiPointImplB.GetXY(indexB);
                        pointB.x = pointB.x * this.m_rpu;
                        pointB.y = pointB.y * this.m_rpu;
                        // geodetic_distance writes into peDouble.val. A zero cannot be beaten, so
                        // the search returns at once.
                        ESRI.ArcGIS.PE.PeLineType.geodetic_distance(this.m_a, this.m_eSquared, pointA.x, pointA.y, pointB.x, pointB.y, peDouble, null, null, (int)this.m_curveType);
                        if (peDouble.val < minDistance)
                        {
                            minDistance = peDouble.val;
                            if (minDistance == 0)
                            {
                                return minDistance;
                            }
                        }
                    }
                }
            }
            return minDistance;
        }

        /// <summary>
        /// Picks the envelope point nearest to pt2D in plain x/y terms and returns the geodetic
        /// distance to it; a point inside both intervals gives 0. An axis outside its interval
        /// snaps to the nearer bound, and an axis inside keeps the point's own value. Example: an
        /// envelope of x 0..10 and y 0..10 with point (15, 5) is insideY, so the target is (10, 5);
        /// point (15, 20) gives the corner (10, 10).
        /// </summary>
        private double _EnvelopePointGeodeticDistance(ref Envelope2D env2D, ref Point2D pt2D)
        {
            double nearestX;
            double nearestY;
            ESRI.ArcGIS.PE.PeDouble peDouble = new ESRI.ArcGIS.PE.PeDouble();
            Envelope1D intervalX = new Envelope1D();
            Envelope1D intervalY = new Envelope1D();
            env2D.QueryIntervalX(ref intervalX);
            env2D.QueryIntervalY(ref intervalY);
            bool insideX = pt2D.x >= intervalX.vmin && pt2D.x <= intervalX.vmax;
            bool insideY = pt2D.y >= intervalY.vmin && pt2D.y <= intervalY.vmax;
            if (insideY && insideX)
            {
                return 0;
            }
            Point2D nearestPoint = new Point2D();
            if (pt2D.x >= intervalX.vmin)
            {
                nearestX = intervalX.vmax;
            }
            else
            {
                nearestX = intervalX.vmin;
            }
            nearestPoint.x = nearestX;
            if (pt2D.y >= intervalY.vmin)
            {
                nearestY = intervalY.vmax;
            }
            else
            {
                nearestY = intervalY.vmin;
            }
            nearestPoint.y = nearestY;
            if (insideY)
            {
                nearestPoint.y = pt2D.y;
            }
            else if (insideX)
            {
                nearestPoint.x = pt2D.x;
            }
            Point2D fromPoint = new Point2D();
            Point2D toPoint = new Point2D();
            fromPoint.x = pt2D.x * this.m_rpu;
            fromPoint.y = pt2D.y * this.m_rpu;
            toPoint.x = nearestPoint.x * this.m_rpu;
            toPoint.y = nearestPoint.y * this.m_rpu;
            ESRI.ArcGIS.PE.PeLineType.geodetic_distance(this.m_a, this.m_eSquared, fromPoint.x, fromPoint.y, toPoint.x, toPoint.y, peDouble, null, null, (int)this.m_curveType);
            return peDouble.val;
        }

        /// <summary>
        /// The spheroid is taken from the GCS of sr, cast to PeGeogcs. The squared eccentricity
        /// comes from the flattening f as (2 - f) * f, so f = 0.01 gives 1.99 * 0.01 = 0.0199. The
        /// progress tracker is only used by the projection in _NormalizeAndProject.
        /// </summary>
        public GeodeticDistanceCalculator(SpatialReference sr, GeodeticCurve.Type curveType, ProgressTracker progressTracker)
        {
            this.m_inputSR = (SpatialReferenceImpl)sr;
            SpatialReferenceImpl gCS = (SpatialReferenceImpl)sr.GetGCS();
            this.m_inputGCS = gCS;
            this.m_tolerance = 0;
            PeCoordSysValue peCoordSysVal = gCS.m_peCoordSysVal;
            ESRI.ArcGIS.PE.PeSpheroid spheroid = ((ESRI.ArcGIS.PE.PeGeogcs)(peCoordSysVal == null ? null : peCoordSysVal.m_peCoordSys)).getDatum().getSpheroid();
            double flattening = spheroid.getFlattening();
            this.m_a = spheroid.getAxis();
            this.m_eSquared = (2 - flattening) * flattening;
            this.m_rpu = this.m_inputGCS.GetUnit().GetUnitToBaseFactor();
            this.m_curveType = curveType;
            this.m_progressTracker = progressTracker;
            this.m_envelopePercentageGrowth = 0.1;
        }

        public double Calculate(Geometry geometryA, Geometry geometryB)
        {
            geometryA.GetGeometryType();
            geometryB.GetGeometryType();
            geometryA = this._NormalizeAndProject(geometryA);
            geometryB = this._NormalizeAndProject(geometryB);
            return this._ExecuteBruteForce(geometryA, geometryB);
        }
    }
}
