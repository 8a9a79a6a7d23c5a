/*
 * Checks the arguments of a geodetic densify-by-length request and hands the geometries to
 * OperatorGeodeticDensifyByLengthCursor. It needs a positive maximum segment length and a non-null
 * spatial reference whose coordinate system type is not Unknown. Anything else throws
 * invalid_argument, preceded by a Debug.Assert when GeometryException.m_assertOnException is set.
 * No geometry is read here: the input cursor is wrapped in a ConverterGeometryCursor and passed on
 * with the length, reference, curve type and tracker unchanged.
 */
using System;
using System.Diagnostics;

namespace aldeVio
{
    class OperatorGeodeticDensifyByLengthLocal : OperatorGeodeticDensifyByLength
    {
        public OperatorGeodeticDensifyByLengthLocal(OperatorFactory engine) : base(engine)
        { 
        }

        public override GeometryCursor Execute(GeometryCursor geoms,
                                               double maxSegmentLengthMeters,
                                               SpatialReference sr,
                                               GeodeticCurve.Type curveType,
                                               ProgressTracker progressTracker)
        {
            if (!(maxSegmentLengthMeters <= 0) && sr != null)
            {
                // A null sr has already failed the outer test, so this type query never runs on
                // null.
                if (sr.GetCoordinateSystemType() == SpatialReference.CSType.Unknown)
                {
                    if (GeometryException.m_assertOnException)
                    {
                        Debug.Assert(false);
                    }
                    throw new GeometryException(GeometryException.Reason.invalid_argument);
                }
                else
                {
                    return new OperatorGeodeticDensifyByLengthCursor(new ConverterGeometryCursor(geoms),
                                                                     maxSegmentLengthMeters, 
                                                                     sr, 
                                                                     curveType,
                                                                     progressTracker);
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
