using System;

namespace ESRI.ArcGIS.Mobile.Geometries.Algorithms
{
    internal static class LineIntersector
    {
        /// <summary>
        /// Computes the intersection for specified coordinate and a line segment using robust computation.
        /// </summary>
        /// <param name="p"><see cref="Coordinate"/> to be tested for intersection.</param>
        /// <param name="p1">Start <see cref="Coordinate"/> of a line segment.</param>
        /// <param name="p2">End <see cref="Coordinate"/> of a line segment.</param>
        /// <returns>A <see cref="LineIntersection"/> object containing specified coordinate 
        /// and line segment along with their topological location.</returns>
        public static LineIntersection ComputeIntersection(Coordinate p, Coordinate p1, Coordinate p2)
        {
            LineIntersection intersection = new LineIntersection();
            intersection.IsProper = false;
            intersection.IntersectionType = IntersectionType.NoIntersection;

            // p must be collinear with the segment. Any nonzero orientation, tested from either
            // end, rejects it.
            if (AlgorithmLibrary.SideOfCoordinateAlongLine(p1, p2, p) != 0 || AlgorithmLibrary.SideOfCoordinateAlongLine(p2, p1, p) != 0) return intersection;

            // p is collinear but outside the segment's extent.
            if(! AlgorithmLibrary.IsBetween(p, p1, p2) )
                return intersection;

            // Proper only when p lies strictly inside the segment. This overload never fills
            // InputLines or IntersectionCoordinates.
            intersection.IsProper = ! (p.EquivalentTo(p1) || p.EquivalentTo(p2));
            intersection.IntersectionType = IntersectionType.Intersection;
            return intersection;
        }

        /// <summary>
        /// Bounding-box overlap test in which boxes that only touch count as overlapping. Example:
        /// p with x 0..2 and q with x 2..5 pass, since 0 &gt; 5 and 2 &lt; 2 are both false.
        /// </summary>
        public static bool EnvelopeIntersect(Coordinate p1, Coordinate p2, Coordinate q1, Coordinate q2)
        {
            double highX_1 = Math.Max(q1.X, q2.X);
            double lowX_1 = Math.Min(p1.X, p2.X);

            if (lowX_1 > highX_1)
                return false;

            double lowX_2 = Math.Min(q1.X, q2.X);
            double highX_2 = Math.Max(p1.X, p2.X);
            
            if (highX_2 < lowX_2 )
                return false;

            // The X-named variables are reused here for Y bounds.
            highX_1 = Math.Max(q1.Y, q2.Y);
            lowX_1 = Math.Min(p1.Y, p2.Y);

            if( lowX_1 > highX_1) return false;

            lowX_2 = Math.Min(q1.Y, q2.Y);
            highX_2 = Math.Max(p1.Y, p2.Y);
             
            if( highX_2 < lowX_2 ) return false;

            return true;
        }

        /// <summary>
        /// Computes the intersection between two line segments using robust computation.
        /// </summary>
        /// <param name="p1">Start <see cref="Coordinate"/> of the first line segment.</param>
        /// <param name="p2">End <see cref="Coordinate"/> of the first line segment.</param>
        /// <param name="q1">Start <see cref="Coordinate"/> of the second line segment.</param>
        /// <param name="q2">End <see cref="Coordinate"/> of the second line segment.</param>
        /// <returns>A <see cref="LineIntersection"/> object containing two line segments along with 
        /// their topological location.</returns>
        public static LineIntersection ComputeIntersection(Coordinate p1, Coordinate p2, Coordinate q1, Coordinate q2)
        {
            LineIntersection result = new LineIntersection();
            result.IsProper = false;
            result.IntersectionType = IntersectionType.NoIntersection;
            // InputLines is filled even when the result is NoIntersection.
            result.InputLines = new Coordinate[2, 2];
            result.InputLines[0, 0] = p1;
            result.InputLines[0, 1] = p2;
            result.InputLines[1, 0] = q1;
            result.InputLines[1, 1] = q2;
            

            // The cheap box test rejects most pairs before any orientation test.
            if (! EnvelopeIntersect(p1, p2, q1, q2))
            {
                return result;
            }

            int pqSide1Orientation = AlgorithmLibrary.SideOfCoordinateAlongLine(p1, p2, q1);
            int pqSide2Orientation = AlgorithmLibrary.SideOfCoordinateAlongLine(p1, p2, q2);

            // Both q ends strictly on the same side of line p means the segments cannot meet. A
            // zero, meaning an end lies on the line, does not reject.
            if ((pqSide1Orientation > 0 && pqSide2Orientation > 0) || (pqSide1Orientation < 0 && pqSide2Orientation < 0) )
            {
                return result;
            }

            int qpSide1Orientation = AlgorithmLibrary.SideOfCoordinateAlongLine(q1, q2, p1);
            int qpSide2Orientation = AlgorithmLibrary.SideOfCoordinateAlongLine(q1, q2, p2);

            // The same test with the roles swapped: both p ends strictly on one side of line q.
            if ((qpSide1Orientation > 0 && qpSide2Orientation > 0) || (qpSide1Orientation < 0 && qpSide2Orientation < 0))
                return result;

            // All four orientations zero means the segments are collinear. That result can carry
            // two coordinates instead of one.
            if (pqSide1Orientation == 0 && pqSide2Orientation == 0 && qpSide1Orientation == 0 && qpSide2Orientation == 0)
            {
                return ComputeCollinearIntersection(p1, p2, q1, q2, result);
            }

            /*
             * At this point we know that there is a single intersection point 
             * (since the lines are not collinear).
             *
             * Check if the intersection is an endpoint. If it is, copy the endpoints into the result.
             */

            result.IntersectionCoordinates = new Coordinate[1];

            // The point returned is an existing input coordinate, not a computed one. The
            // assignments run in order, so when several orientations are zero the last match wins:
            // p2, then p1, then q2, then q1.
            if (pqSide1Orientation == 0 || pqSide2Orientation == 0 || qpSide1Orientation == 0 || qpSide2Orientation == 0)
            {
                /**
                * Check for two equal endpoints.
                * This is done explicitly rather than by the orientation tests
                * below in order to improve robustness.
                * 
                * [An example where the orientation tests fail to be consistent is
                * the following (where the true intersection is at the shared endpoint
                * POINT (19.850257749638203 46.29709338043669)
                * 
                * LINESTRING ( 19.850257749638203 46.29709338043669, 20.31970698357233 46.76654261437082 )
                * and
                * LINESTRING ( -48.51001596420236 -22.063180333403878, 19.850257749638203 46.29709338043669 )
                * 
                * which used to produce the INCORRECT result: (20.31970698357233, 46.76654261437082, NaN)
                */

                result.IsProper = false;
            
                if (pqSide1Orientation == 0) result.IntersectionCoordinates[0] = q1;
                if (pqSide2Orientation == 0) result.IntersectionCoordinates[0] = q2;
                if (qpSide1Orientation == 0) result.IntersectionCoordinates[0] = p1;
                if (qpSide2Orientation == 0) result.IntersectionCoordinates[0] = p2;
            }
            else
            {
                // Only the strict crossing case computes a new point, and only this case is
                // proper.
                result.IsProper = true;
                result.IntersectionCoordinates[0] = Intersection(p1, p2, q1, q2);
            }

            result.IntersectionType = IntersectionType.Intersection;
            return result;
        }

        /// <summary>
        /// Computes intersection point of the two line segments using floating-point arithmetic.
        /// </summary>
        /// <param name="p1">First Coordinate of the first line segment.</param>
        /// <param name="p2">Second Coordinate of the first line segment.</param>
        /// <param name="q1">First Coordinate of the second line segment.</param>
        /// <param name="q2">Second Coordinate of the second line segment.</param>
        /// <returns>A <see cref="Coordinate"/> representing a point where two line segments intersect.</returns>
        private static Coordinate Intersection(Coordinate p1, Coordinate p2, Coordinate q1, Coordinate q2)
        {
            // Normalize changes its arguments, so it gets new Coordinates built from the inputs,
            // not the inputs themselves.
            Coordinate p1OriginCoordinate = new Coordinate(p1);
            Coordinate p2OriginCoordinate = new Coordinate(p2);

            Coordinate q1OriginCoordinate = new Coordinate(q1);
            Coordinate q2OriginCoordinate = new Coordinate(q2);
            Coordinate normalizedCoordinate = new Coordinate();

            // All four points are shifted by the smallest-magnitude X and Y so the arithmetic runs
            // near the origin; the shift is added back below. Example: X values 1000.5, 1002,
            // 999.8, 1001 become 0.7, 2.2, 0, 1.2.
            Normalize(ref p1OriginCoordinate, ref p2OriginCoordinate, ref q1OriginCoordinate, ref q2OriginCoordinate, ref normalizedCoordinate);
            Coordinate intersection = ESRI.ArcGIS.Mobile.Geometries.Graphs.HomogenousCoordinate.Intersection(p1OriginCoordinate, p2OriginCoordinate, q1OriginCoordinate, q2OriginCoordinate);
            intersection.X += normalizedCoordinate.X;
            intersection.Y += normalizedCoordinate.Y;

            return intersection;
        }

        /// <summary>
        /// Returns the argument with the smallest absolute value, keeping its sign. Strict
        /// comparisons keep the earlier argument on ties. Example: (-3, 2, -2, 5) gives 2.
        /// </summary>
        private static Double SmallestInAbsValue(double x1, double x2, double x3, double x4)
        {
            double x = x1;
            double xabs = Math.Abs(x);
            if( Math.Abs(x2) < xabs ) 
            {
                x = x2;
                xabs = Math.Abs(x2);
            }
            if( Math.Abs(x3) < xabs ) 
            {
                x = x3;
                xabs = Math.Abs(x3);
            }
            if( Math.Abs(x4) < xabs ) 
            {
                x = x4;
            }

            return x;
        }

        // copied from http://tog.acm.org/resources/GraphicsGems/gemsii/xlines.c
        private static void Normalize(ref Coordinate n1, ref Coordinate n2, ref Coordinate n3, ref Coordinate n4, ref Coordinate normalizedCoordinate)
        {
            normalizedCoordinate.X = SmallestInAbsValue(n1.X, n2.X, n3.X, n4.X);
            normalizedCoordinate.Y = SmallestInAbsValue(n1.Y, n2.Y, n3.Y, n4.Y);
            n1.X -= normalizedCoordinate.X; n1.Y -= normalizedCoordinate.Y;
            n2.X -= normalizedCoordinate.X; n2.Y -= normalizedCoordinate.Y;
            n3.X -= normalizedCoordinate.X; n3.Y -= normalizedCoordinate.Y;
            n4.X -= normalizedCoordinate.X; n4.Y -= normalizedCoordinate.Y;
        }

        private static LineIntersection ComputeCollinearIntersection(Coordinate p1, Coordinate p2, Coordinate q1, Coordinate q2, LineIntersection result)
        {
            // The order below matters. Full containment of q is tested first, so equal segments
            // report q's endpoints. Next comes containment of p, then the four partial overlaps.
            // IsProper stays false in every collinear result.
            bool q1inP = AlgorithmLibrary.IsBetween(q1, p1, p2);
            bool q2inP = AlgorithmLibrary.IsBetween(q2, p1, p2);
            bool p1inQ = AlgorithmLibrary.IsBetween(p1, q1, q2);
            bool p2inQ = AlgorithmLibrary.IsBetween(p2, q1, q2);

            if (q1inP && q2inP)
            {
                result.IntersectionCoordinates = new Coordinate[2];
                result.IntersectionCoordinates[0] = q1;
                result.IntersectionCoordinates[1] = q2;
                result.IntersectionType = IntersectionType.Collinearity;
                return result;
            }
            if (p1inQ && p2inQ)
            {
                result.IntersectionCoordinates = new Coordinate[2];
                result.IntersectionCoordinates[0] = p1;
                result.IntersectionCoordinates[1] = p2;
                result.IntersectionType = IntersectionType.Collinearity;
                return result;
            }
            // A partial overlap is bounded by one endpoint from each segment. It is an
            // Intersection only when those endpoints coincide and both other ends lie outside.
            // Example: p (0,0)-(2,0) and q (2,0)-(5,0) take the q1/p2 branch, since q1 equals p2,
            // and give Intersection at (2,0) twice.
            if (q1inP && p1inQ)
            {
                result.IntersectionCoordinates = new Coordinate[2];
                result.IntersectionCoordinates[0] = q1;
                result.IntersectionCoordinates[1] = p1;
                result.IntersectionType = (q1.EquivalentTo(p1) && 
                    !q2inP && !p2inQ) ? IntersectionType.Intersection : IntersectionType.Collinearity;
                return result;
            }
            if (q1inP && p2inQ)
            {
                result.IntersectionCoordinates = new Coordinate[2];
                result.IntersectionCoordinates[0] = q1;
                result.IntersectionCoordinates[1] = p2;
                result.IntersectionType = (q1.EquivalentTo(p2) && 
                    !q2inP && !p1inQ) ? IntersectionType.Intersection : IntersectionType.Collinearity;
                return result;
            }
            if (q2inP && p1inQ)
            {
                result.IntersectionCoordinates = new Coordinate[2];
                result.IntersectionCoordinates[0] = q2;
                result.IntersectionCoordinates[1] = p1;
                result.IntersectionType = (q2.EquivalentTo(p1) && 
                    !q1inP && !p2inQ) ? IntersectionType.Intersection : IntersectionType.Collinearity;
                return result;
            }
            if (q2inP && p2inQ)
            {
                result.IntersectionCoordinates = new Coordinate[2];
                result.IntersectionCoordinates[0] = q2;
                result.IntersectionCoordinates[1] = p2;
                result.IntersectionType = (q2.EquivalentTo(p2) && 
                    !q1inP && !p1inQ) ? IntersectionType.Intersection : IntersectionType.Collinearity;
                return result;
            }

            // No endpoint of either segment lies within the other.
            result.IntersectionType = IntersectionType.NoIntersection;
            return result;
        }
    }
}
