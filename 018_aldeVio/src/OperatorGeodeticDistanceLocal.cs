/*
 * Computes the geodetic distance between two geometries after checking the inputs. Each of these
 * throws invalid_argument: a null geometry or reference, an Unknown coordinate system type, an
 * envelope under a projected non-pannable reference, or a pair where neither type code has bit 5
 * (value 32) set. An empty input returns 0 before any spheroid work. Single points are wrapped
 * into one-point multipoints, and a new GeodeticDistanceCalculator with no progress tracker
 * measures the pair, so the spheroid is read again on each call.
 */
using System;
using System.Diagnostics;

namespace aldeVio {
    class OperatorGeodeticDistanceLocal : OperatorGeodeticDistance
    {
        public OperatorGeodeticDistanceLocal(OperatorFactory engine) : base(engine)
        { }

        public override double Execute(Geometry geom1,
                                       Geometry geom2,
                                       SpatialReference spatialRef,
                                       GeodeticCurve.Type curveType,
                                       ProgressTracker progressTracker)
        {
            if (geom1 != null && geom2 != null && spatialRef != null && spatialRef.GetCoordinateSystemType() != SpatialReference.CSType.Unknown)
            {
                Geometry geometryA;
                Geometry geometryB;
                Geometry.GeometryType geometryTypeA = geom1.GetGeometryType();
                Geometry.GeometryType geometryTypeB = geom2.GetGeometryType();
                // The envelope rule applies only to projected references that are not pannable;
                // geographic and pannable references accept envelopes.
                if (spatialRef.GetCoordinateSystemType() == SpatialReference.CSType.Projected && !spatialRef.IsPannable() && (geometryTypeA == Geometry.GeometryType.enumEnvelope || geometryTypeB == Geometry.GeometryType.enumEnvelope))
                {
                    if (GeometryException.m_assertOnException)
                    {
                        Debug.Assert(false);
                    }
                    throw new GeometryException(GeometryException.Reason.invalid_argument);
                }
                else if (((int)geometryTypeA >> 5 & 1) == 0 && ((int)geometryTypeB >> 5 & 1) == 0)
                {
                    if (GeometryException.m_assertOnException)
                    {
                        Debug.Assert(false);
                    }
                    throw new GeometryException(GeometryException.Reason.invalid_argument);
                }
                else if (geom1.IsEmpty() || geom2.IsEmpty())
                {
                    return 0;
                }
                else
                {
                    // Both multipoints are created on every call. A point input becomes the only
                    // member of one, so that it reaches the calculator as a multipoint, while
                    // other inputs pass through as they are.
                    MultiPoint multiPointA = new MultiPoint();
                    MultiPoint multiPointB = new MultiPoint();
                    if (geom1.GetGeometryType() != Geometry.GeometryType.enumPoint)
                    {
                        geometryA = geom1;
                    }
                    else
                    {
                        multiPointA.Add((Point)geom1);
                        geometryA = multiPointA;
                    }
                    if (geom2.GetGeometryType() != Geometry.GeometryType.enumPoint)
                    {
                        geometryB = geom2;
                    }
                    else
                    {
                        multiPointB.Add((Point)geom2);
                        geometryB = multiPointB;
                    }
                    GeodeticDistanceCalculator geodeticDistanceCalculator = new GeodeticDistanceCalculator(spatialRef,
                                                                                                            curveType,
                                                                                                            null);
                    return geodeticDistanceCalculator.Calculate(geometryA, geometryB);
                }
            }
            else
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }
        }
    }
}
