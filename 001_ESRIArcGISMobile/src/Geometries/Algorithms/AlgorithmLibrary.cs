/*
 * Planar geometry helpers: exact-sign 2x2 determinants, orientation and winding tests,
 * point-in-ring and point-on-line tests, and squared distances between points and segments or
 * between two segments. SignOfDet2x2 is the shared primitive, and SideOfCoordinateAlongLine,
 * IsCoordinateInRing and IsCounterClockwise all reduce to it. Distances come back squared so
 * callers can compare them without square roots, and the segment-to-segment overload falls back on
 * the point-to-segment overload for endpoint cases. All methods are static and keep no state;
 * ClosestCoordinateToLineSegment is the only one that writes into a caller's Coordinate.
 */
using System;
using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile.Geometries.Algorithms
{
    internal static class AlgorithmLibrary
    {
        /// <summary>
        /// Returns the sign of deltaX1*deltaY2 - deltaX2*deltaY1, the cross product of the two
        /// deltas. When a factor of either product is zero, the sign is read from the remaining
        /// non-zero factors instead of multiplying, so the answer does not rest on a rounded
        /// product. Example: (0, 2, 3, 5) takes the first branch with deltaY1 &gt; 0 and deltaX2
        /// &gt; 0 and returns -1, matching 0*5 - 3*2 = -6.
        /// </summary>
        public static int SignOfDet2x2(double deltaX1, double deltaY1, double deltaX2, double deltaY2)
        { 
            #region checks for zero values
            // The first product is zero here, so the result is the sign of -(deltaX2*deltaY1); if
            // that product is zero too, the determinant is zero.
            if (deltaX1 == 0 || deltaY2 == 0)
            {
                if (deltaY1 == 0 || deltaX2 == 0)
                {
                    return 0;
                }

                if (deltaY1 > 0)
                {
                    if (deltaX2 > 0)
                    {
                        return -1;
                    }                    
                    return 1;
                }

                if (deltaX2 > 0)
                {
                    return 1;
                }
                return -1;
            }
            else if (deltaY1 == 0 || deltaX2 == 0)
            {
                // The second product is zero in this branch, so the result is the sign of
                // deltaX1*deltaY2 alone.
                if (deltaY2 > 0)
                {
                    if (deltaX1 > 0)
                    {
                        return 1;
                    }
                    return -1;
                }

                if (deltaX1 > 0)
                {
                    return -1;
                }
                return 1;
            }
            #endregion

            // Reached only when all four inputs are non-zero.
            double n = deltaX1 * deltaY2 - deltaX2 * deltaY1;

            return Math.Sign(n);
        }

        /// <summary>
        /// Sign of the cross product of (p2 - p1) and (q - p2): in a y-up plane, 1 when q is left
        /// of the directed line p1 to p2, -1 when right, 0 when collinear. Example: p1 (0,0), p2
        /// (1,0), q (1,1) gives 1*1 - 0*0 = 1.
        /// </summary>
        public static int SideOfCoordinateAlongLine(Coordinate p1, Coordinate p2, Coordinate q)
        {
            double a1 = p2.X - p1.X, b1 = p2.Y - p1.Y;
            double a2 = q.X - p2.X, b2 = q.Y - p2.Y;

            return SignOfDet2x2(a1, b1, a2, b2);
        }

        /// <summary>
        /// Inclusive bounding-box test against the two line coordinates; it does not check that the
        /// coordinate lies on the line itself.
        /// </summary>
        internal static bool IsBetween(Coordinate coordinate, Coordinate lineCoordinate0, Coordinate lineCoordinate1)
        {
            return (coordinate.X >= Math.Min(lineCoordinate0.X, lineCoordinate1.X)) && (coordinate.X <= Math.Max(lineCoordinate0.X, lineCoordinate1.X)) &&
                (coordinate.Y >= Math.Min(lineCoordinate0.Y, lineCoordinate1.Y)) && (coordinate.Y <= Math.Max(lineCoordinate0.Y, lineCoordinate1.Y));
        }

        /// <summary>
        /// Linear scan with EquivalentTo; an empty list yields false.
        /// </summary>
        public static bool IsCoordinateOnVertex(Coordinate coordinate, IList<Coordinate> vertices)
        {
            for (int nIndex = 0, nLength = vertices.Count; nIndex < nLength; nIndex++)
            {
                if (coordinate.EquivalentTo(vertices[nIndex]))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Each consecutive pair is tested as a segment; fewer than two coordinates means no
        /// segments and false.
        /// </summary>
        public static bool IsCoordinateOnLineString(Coordinate coordinate, IList<Coordinate> lineString)
        {
            for (int nIndex = 1, count = lineString.Count; nIndex < count; nIndex++)
            {
                LineIntersection intersection = LineIntersector.ComputeIntersection(coordinate, lineString[nIndex - 1], lineString[nIndex]);
                if (intersection.HasIntersection)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Crossing-number test: counts ring edges crossed by the horizontal ray from the
        /// coordinate toward +X, and an odd count means inside. Only consecutive pairs form edges,
        /// so the closing edge is tested only when the ring repeats its first coordinate at the
        /// end.
        /// </summary>
        public static bool IsCoordinateInRing(Coordinate coordinate, IList<Coordinate> ring)
        {
            int numPointsCross = 0;
            for (int i = 1, iLength = ring.Count; i < iLength; i++)
            {
                Coordinate c1 = ring[i], c2 = ring[i-1];
                double deltaX1 = c1.X - coordinate.X;
                double deltaY1 = c1.Y - coordinate.Y;
                double deltaX2 = c2.X - coordinate.X;
                double deltaY2 = c2.Y - coordinate.Y;
                // Half-open straddle rule, with one endpoint strictly above and the other at or
                // below. Horizontal edges are skipped, and a vertex on the ray counts once where
                // the ring passes through it.
                if ((deltaY1 > 0 && deltaY2 <= 0) || (deltaY2 > 0 && deltaY1 <= 0))
                {
                    int sign = SignOfDet2x2(deltaX1, deltaY1, deltaX2, deltaY2);
                    // The crossing lies at X offset det/(deltaY2 - deltaY1) from the coordinate,
                    // so direction > 0 means the crossing is to the right. Example: for square
                    // (0,0),(2,0),(2,2),(0,2),(0,0) and point (1,1), edge (2,0)-(2,2) has sign -1
                    // and deltaY2 - deltaY1 = -2, giving direction 1, which is counted. Edge
                    // (0,2)-(0,0) gives direction -1. The count is 1, so the point is inside.
                    int direction = (deltaY2 - deltaY1 > 0) ? sign : -sign;
                    if (direction > 0)
                    {
                        numPointsCross++;
                    }
                }
            }
            return (numPointsCross % 2 == 1);
        }

        /// <summary>
        /// Decides orientation from the turn prev, hi, next at the highest vertex, where a left
        /// turn means counterclockwise. A null list, fewer than four coordinates, or neighbours
        /// that cannot be told apart from the top vertex all return false.
        /// </summary>
        public static bool IsCounterClockwise(IList<Coordinate> coordinates)
        {
            //http://www.faqs.org/faqs/graphics/algorithms-faq/ 
            //subject 2.07

            if (coordinates == null)
            {
                return false;
            }

            int nLength = coordinates.Count;
            if (nLength < 4)
            {
                return false;
            }

            //find the highest point in the list
            Coordinate hi = coordinates[0];
            int nHiIndex = 0;
            int nIndexPoint;
            // Strict > keeps the first of several coordinates sharing the top Y.
            for (nIndexPoint = 1; nIndexPoint < nLength; nIndexPoint++)
            {
                if (coordinates[nIndexPoint].Y > hi.Y)
                {
                    hi = coordinates[nIndexPoint];
                    nHiIndex = nIndexPoint;
                }
            }

            int iPrevIndex = nHiIndex;
            // Walks backward with wrap-around past coordinates equivalent to hi, such as the
            // repeated closing coordinate when hi is first. It stops after a full circle if every
            // coordinate equals hi.
            do
            {
                iPrevIndex--;
                if (iPrevIndex < 0)
                {
                    iPrevIndex = coordinates.Count - 1;
                }
            } while (coordinates[iPrevIndex].EquivalentTo(hi) && iPrevIndex != nHiIndex);

            int iNextIndex = nHiIndex;
            do
            {
                iNextIndex = (iNextIndex + 1) % coordinates.Count;
            } while (coordinates[iNextIndex].EquivalentTo(hi) && iNextIndex != nHiIndex);

            Coordinate prev = coordinates[iPrevIndex];
            if (prev.EquivalentTo(hi))
            {
                return false;
            }
            Coordinate next = coordinates[iNextIndex];
            if (next.EquivalentTo(hi))
            {
                return false;
            }

            // A spike whose two neighbours coincide gives no usable turn.
            if (prev.EquivalentTo(next))
            {
                return false;
            }

            // Example: for ring (0,0),(2,0),(2,2),(0,2),(0,0), hi is (2,2), prev is (2,0) and next
            // is (0,2). The cross of (0,2) and (-2,0) is 4, so the ring is counterclockwise. A
            // collinear turn falls back to X: prev right of next counts as counterclockwise.
            int winding = SideOfCoordinateAlongLine(prev, hi, next);
            return winding == 0 ? prev.X > next.X : winding > 0;
        }

        /// <summary>
        /// u is the dot product of (coordinate - start) with the segment direction, and du is the
        /// squared length, so u/du is the projection parameter. At or below 0 the start is nearest,
        /// above 1 the end is, and otherwise the perpendicular distance is used.
        /// </summary>
        public static double SquareDistance(Coordinate coordinate, Coordinate startCoordinate, Coordinate endCoordinate)
        {
            // A degenerate segment avoids dividing by a zero length below.
            if (startCoordinate.EquivalentTo(endCoordinate))
            {
                return coordinate.SquareDistance(startCoordinate);
            }

            double u = (coordinate.X - startCoordinate.X) * (endCoordinate.X - startCoordinate.X) +
                (coordinate.Y - startCoordinate.Y) * (endCoordinate.Y - startCoordinate.Y);

            double du = (endCoordinate.X - startCoordinate.X) * (endCoordinate.X - startCoordinate.X) +
                (endCoordinate.Y - startCoordinate.Y) * (endCoordinate.Y - startCoordinate.Y);
            int nSign = Math.Sign(Math.Sign(u) * Math.Sign(du));
            if (nSign <= 0)
            {
                return coordinate.SquareDistance(startCoordinate);
            }

            if (u > du)
            {
                return coordinate.SquareDistance(endCoordinate);
            }

            // uy is the cross product of the direction and (start - coordinate), and uy^2/length^2
            // is the squared perpendicular distance. Example: coordinate (1,1) and segment
            // (0,0)-(2,0) give u 2, du 4, uy -2, result 4/4 = 1.
            double uy = (startCoordinate.Y - coordinate.Y) * (endCoordinate.X - startCoordinate.X) -
                       (startCoordinate.X - coordinate.X) * (endCoordinate.Y - startCoordinate.Y);

            double du2 = (endCoordinate.X - startCoordinate.X) * (endCoordinate.X - startCoordinate.X) +
                (endCoordinate.Y - startCoordinate.Y) * (endCoordinate.Y - startCoordinate.Y);

            double r = (uy * uy) / (du2);

            return r;
        }

        /// <summary>
        /// Squared distance between segments a-b and c-d: 0 when they intersect, otherwise the
        /// smallest endpoint-to-segment distance. With t = udotC/udotD and s = wdotA/wdotB, the
        /// lines meet at a + t(b - a) = c + s(d - c).
        /// </summary>
        public static double SquareDistance(Coordinate a, Coordinate b, Coordinate c, Coordinate d)
        {
            #region Initialize
            // A degenerate segment reduces to the point-to-segment case.
            if (a.EquivalentTo(b))
            {
                return SquareDistance(a, c, d);
            }
            if (c.EquivalentTo(d))
            {
                return SquareDistance(d, a, b);
            }
            // AC cross BAC
            double udotC = (a.Y - c.Y) * (d.X - c.X) - (a.X - c.X) * (d.Y - c.Y);
            // BD cross BAC
            double udotD = (b.X - a.X) * (d.Y - c.Y) - (b.Y - a.Y) * (d.X - c.X);

            // CA cross ACD
            double wdotA = (a.Y - c.Y) * (b.X - a.X) - (a.X - c.X) * (b.Y - a.Y);
            // DB cross ACD
            double wdotB = (b.X - a.X) * (d.Y - c.Y) - (b.Y - a.Y) * (d.X - c.X);
            #endregion

            #region Parallel
            double dac, dbc, dad, dbd;
            // udotD and wdotB are the same cross product of the two directions; zero means
            // parallel or collinear, where t and s are undefined.
            if (udotD == 0 || wdotB == 0)// if Lines are parallel 
            {
                dac = SquareDistance(d, a, b);
                dbc = SquareDistance(c, a, b);

                dad = SquareDistance(a, c, d);
                dbd = SquareDistance(b, c, d);
                return Math.Min(Math.Min(dbc, dac), Math.Min(dad, dbd));
            }
            #endregion

            // A negative sign or a magnitude ratio above 1 puts t or s outside [0, 1], so the
            // crossing lies off a segment and the nearest pair involves an endpoint. Example: a
            // (0,0), b (2,2), c (0,2), d (2,0) give udotC -4, udotD -8 and wdotA -4, so t = s =
            // 0.5 and the result is 0.
            int nSignOfC = Math.Sign(Math.Sign(udotC) * Math.Sign(udotD));
            int nSignOfA = Math.Sign(Math.Sign(wdotA) * Math.Sign(wdotB));

            bool bignoreAB = Math.Abs(udotC) > Math.Abs(udotD);
            bool bignoreCD = Math.Abs(wdotA) > Math.Abs(wdotB);
            if (nSignOfC < 0 || bignoreAB || 
                nSignOfA < 0 || bignoreCD)
            {
                dad = SquareDistance(d, a, b);
                dbc = SquareDistance(c, a, b);

                dac = SquareDistance(a, c, d);
                dbd = SquareDistance(b, c, d);
                return Math.Min(Math.Min(dbc, dad), Math.Min(dac, dbd));
            }
            // Both parameters lie in [0, 1], so the segments cross or touch.
            return 0;
        }

        /// <summary>
        /// Writes the nearest point of segment c1-c2 to targetCoordinate into closestCoordinate and
        /// returns their squared distance, clamping the parameter dProd/dDlSquare to the segment
        /// ends. Example: c1 (0,0), c2 (4,0), target (1,3) give dProd 4, dDlSquare 16 and u 0.25,
        /// so the closest point is (1,0) and the return is 9.
        /// </summary>
        public static double ClosestCoordinateToLineSegment(Coordinate c1, Coordinate c2, Coordinate targetCoordinate, Coordinate closestCoordinate)
        {
            if (c1.EquivalentTo(c2))
            {
                closestCoordinate.Assign(c1);
                return targetCoordinate.SquareDistance(closestCoordinate);
            }

            double deltaXThis = c2.X - c1.X;
            double deltaYThis = c2.Y - c1.Y;
            double deltaXArg = targetCoordinate.X - c1.X;
            double deltaYArg = targetCoordinate.Y - c1.Y;
            double dProd = (deltaXArg * deltaXThis + deltaYArg * deltaYThis);
            double dDlSquare = deltaXThis * deltaXThis + deltaYThis * deltaYThis;
            // The projection falls before c1.
            if ((dProd < 0 && dDlSquare > 0) ||
                (dProd > 0 && dDlSquare < 0))
            {
                closestCoordinate.Assign(c1);
                return targetCoordinate.SquareDistance(closestCoordinate);
            }

            #region c2 is the closest
            if (dProd > dDlSquare)
            {
                closestCoordinate.Assign(c2);
                return targetCoordinate.SquareDistance(closestCoordinate);
            }
            #endregion

            // Linear interpolation with u between 0 and 1.
            double u = (double)dProd / (double)dDlSquare;
            double s = 1 - u;
            closestCoordinate.Assign(s * c1.X + u * c2.X, s * c1.Y + u * c2.Y);
            return targetCoordinate.SquareDistance(closestCoordinate);
        }
    }
}
