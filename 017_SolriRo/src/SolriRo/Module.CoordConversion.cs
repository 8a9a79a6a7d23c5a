using System;
using System.Collections.Generic;

namespace SolriRo
{
    /// <summary>
    /// This is the internal conversion routines for the converting general format to/from the
    /// internal trCheck format.
    /// </summary>
    internal partial class Module
    {
		#region	Constant definitions

        private const int TrIllegalCoordinates = -2021;
        private const int TrNullFeature = -2002;
        private const int TrOpenShell = -2030;
        private const int TrBadShells = -2031;
        private const int TrVerticalArea = -2033;
        private const long TrMaxSystemCoord = 9007199254740992L;
        private const long TrMax32BitSystemCoord = 2147483647L;

		#endregion   Constant definitions
			
		#region	Procedures

        /// <summary>
        /// Adjusts the search data by locating the points of one feature on the other one.
        /// </summary>
        internal static void adjustSearchDataToConversion(SEARCHDATA sd, SE_FEATURESPEC rightFeat)
        {
            int checkIsPrimitive, nnext;

            // Bit 1 of the right feature's entity decides which feature is walked point by point
            // and which one is searched.
            if ((rightFeat.feat.entity & 1) != 0)
            {
                nnext = sd.sdim;
                // The feature that is not searched sets its own dimension in its row or column:
                // the exterior cell gets dim-1 and the boundary cell gets dim. For example, with
                // sdim 2, dims[2,0] becomes 1 and dims[2,1] becomes 2.
                sd.dims[2, 0] = nnext - 1;
                sd.dims[2, 1] = nnext;
                checkIsPrimitive = 0;
            }
            else
            {
                nnext = sd.pdim;
                sd.dims[0, 2] = nnext - 1;
                sd.dims[1, 2] = nnext;
                checkIsPrimitive = 1;
            }

            SE_FEATURESPEC finish, start;

            start = (checkIsPrimitive == 0) ? sd.sf : rightFeat;
            finish = (checkIsPrimitive == 0) ? rightFeat : sd.sf;

            int numPoints = finish.feat.numofpts;
            for (int i = 0; i < numPoints; i++)
            {
                // A point already found on the other feature has had its flags set by find_point,
                // so it needs no further test.
                if (find_point(ref finish.feat.pt[i], start, sd, checkIsPrimitive) != 0)
                    continue;

                // When the walked feature is a line (dimension 2), a point that misses every
                // vertex may still lie on a segment, so line_hit is tried before the point is
                // counted as exterior.
                if (nnext == 2 && line_hit(ref finish.feat.pt[i], start) != 0)
                    sd.dims[1, 1] = 0;
                else if (checkIsPrimitive != 0)
                    sd.dims[2, 1] = 0;
                else
                    sd.dims[1, 2] = 0;
            }

            // A dims value above -1 means that intersection exists; -1 is the empty marker.
            if (sd.dims[1, 1] > -1)
                sd.mask |= 128u;

            if (checkIsPrimitive != 0) // left is primitive
            {
                if (sd.dims[2, 1] == -1)
                    sd.mask |= 4096u;

                if (sd.dims[0, 1] > -1)
                    sd.mask |= 512u;
            }
            else
            {
                if (sd.dims[1, 2] == -1)
                    sd.mask |= 2048u;

                if (sd.dims[1, 0] > -1)
                    sd.mask |= 1024u;
            }
        }

		/// <summary>
		///  To locate if the input point equals to any point in input feature
		/// </summary>
		/// <param name="pt">input point</param>
		/// <param name="fspec">input featurespec which contain feature to be located</param>
		/// <param name="sd">input search data which contain search data in searching</param>
		/// <param name="bPrimary">input variable to indicate if the feature is primary</param>
		/// <returns>1 if the point lies on the feature, otherwise 0</returns>
        internal static int find_point(ref SgSimpleIntPoint pt, SE_FEATURESPEC fspec, SEARCHDATA sd, int bPrimary)
        {
            int i, m, n;
            int j, k;

            if (bPrimary != 0)
                m = sd.pdim;
            else
                m = sd.sdim;

            // The shell, group and path envelopes are tested in turn, so segments are only
            // examined inside boxes that contain the point.
            for (i = fspec.ifirstshell; i < fspec.ilastshell; i++)
            {
                SE_SHELL shell = fspec._shells[i];
                if (pt.x <= shell.win.maxx && pt.x >= shell.win.minx &&
                        pt.y <= shell.win.maxy && pt.y >= shell.win.miny)
                {
                    for (j = shell.ifirstgroup; j < shell.ilastgroup; j++)
                    {
                        SE_GROUP group = fspec._groups[j];
                        if (pt.x <= group.win.maxx && pt.x >= group.win.minx &&
                                pt.y <= group.win.maxy && pt.y >= group.win.miny)
                        {
                            for (k = group.ifirst; k < group.ilast; k++)
                            {
                                SE_PATH path = fspec._paths[k];
                                SgSimpleIntPoint p = fspec.feat.pt[path.ifirst];
                                SgSimpleIntPoint q = fspec.feat.pt[path.ilast];
                                // A path is monotone, so its first and last points bound all its
                                // vertices, and a point outside that box cannot lie on the path.
                                if (pt.y <= System.Math.Max(p.y, q.y) && pt.y >= System.Math.Min(p.y, q.y) &&
                                        pt.x <= System.Math.Max(p.x, q.x) && pt.x >= System.Math.Min(p.x, q.x))
                                {
                                    for (n = path.ifirst; n < path.ilast; n++)
                                    {
                                        SgSimpleIntLine line = new SgSimpleIntLine();
                                        line.p1 = fspec.feat.pt[n];
                                        line.p2 = fspec.feat.pt[n + 1];
                                        if (check_point_in_segment(ref line, ref pt) != 0)
                                        {
                                            int bEndPoints;
                                            if (pt.x == line.p1.x && pt.y == line.p1.y)
                                            {
                                                // A match at a vertex counts as interior except at
                                                // the start of a shell, or always when the dimension
                                                // is 2. For example, the first vertex of a shell
                                                // gives bEndPoints 0.
                                                if (m != 2 && n != shell.ifirst)
                                                    bEndPoints = 1;
                                                else
                                                    bEndPoints = 0;
                                            }
                                            else if (pt.x == line.p2.x && pt.y == line.p2.y)
                                            {
                                                if (m != 2 && n + 1 != shell.ilast)
                                                    bEndPoints = 1;
                                                else
                                                    bEndPoints = 0;
                                            }
                                            else
                                            {
                                                // A point inside a segment, not at either of its
                                                // ends, is an interior hit, and the function returns
                                                // right away.
                                                sd.mask |= 4u;
                                                if (m == 1)
                                                    sd.dims[1, 1] = 0;
                                                else if (bPrimary != 0)
                                                    sd.dims[0, 1] = 0;
                                                else
                                                    sd.dims[1, 0] = 0;
                                                return 1;
                                            }

                                            sd.mask |= 2u;
                                            if (bPrimary != 0)
                                                sd.dims[bEndPoints, 1] = 0;
                                            else
                                                sd.dims[1, bEndPoints] = 0;

                                            return 1;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }

            return 0;
        }

		/// <summary>
		/// Tells whether a shell of the feature starts or ends at a node flagged 0 or 2.
		/// </summary>
		/// <param name="fspec">input SE featurespec which contain SE feature information</param>
		/// <param name="flags">input flags set to the nodes of the feature</param>
		/// <returns>1 if such a shell exists, otherwise 0</returns>
        internal static int hit_flagged_node(SE_FEATURESPEC fspec, byte[] flags)
        {
            for (int i = fspec.ifirstshell; i < fspec.ilastshell; i++)
            {
                SE_SHELL shell = fspec._shells[i];
                // flags is indexed by vertex number, so it must cover every shell's ifirst and
                // ilast.
                if (flags[shell.ifirst] == 0 || flags[shell.ilast] == 0 ||
                    flags[shell.ifirst] == 2 || flags[shell.ilast] == 2)
                    return 1;
            }

            return 0;
        }

		/// <summary>To adjust search data according to right feature specification</summary>
		/// <param name="sd">input SEARCHDATA which contain SE searching information</param>
		/// <param name="pfspec">Right featurespec</param>
		/// <returns>0</returns>
        internal static int adjustSearchDataToCompVerticesLine(SEARCHDATA sd, SE_FEATURESPEC pfspec)
        {
            SgSimpleIntPoint[] xy1;
            SgSimpleIntPoint[] xy2;
            int i = 0, j = 0, k, i0, n1, n2, bRet;
            int hitCoord = 0, hitFirst = 0, hitSecond = 0;
            SgShapeRecord shape1, shape2;

            shape1 = pfspec.feat;
            n1 = shape1.numofpts;
            shape2 = sd.sf.feat;
            n2 = shape2.numofpts;

            // The points are copied before sorting so that the features' own vertex order stays
            // unchanged.
            xy1 = (SgSimpleIntPoint[])shape1.pt.Clone();
            xy2 = (SgSimpleIntPoint[])shape2.pt.Clone();
            IComparer<SgSimpleIntPoint> pCompare = new PCompare();
            if (n1 > 1)
                System.Array.Sort(xy1, pCompare);
            if (n2 > 1)
                System.Array.Sort(xy2, pCompare);

            // This is a merge walk over the two sorted arrays. It stops early once a shared point
            // and unmatched points on both sides have been seen, since no flag can change after
            // that.
            do
            {
                bRet = compare_points(ref xy1[i], ref xy2[j]);
                if (bRet == 0)
                {
                    hitCoord = 1;
                    if (hitFirst != 0 && hitSecond != 0)
                        break;

                    i0 = i;
                    // Runs of equal points are skipped on both sides, so duplicate vertices count
                    // as one match.
                    for (i++; i < n1 && compare_points(ref xy1[i0], ref xy1[i]) == 0; i++) ;
                    for (j++; j < n2 && compare_points(ref xy1[i0], ref xy2[j]) == 0; j++) ;
                }
                else if (bRet < 0)
                {
                    hitFirst = 1;
                    i++;
                }
                else
                {
                    hitSecond = 1;
                    j++;
                }
            }
            while (i < n1 && j < n2 && (hitCoord == 0 || hitFirst == 0 || hitSecond == 0));

            if (hitFirst != 0)
                sd.dims[1, 2] = 0;

            if (hitSecond != 0)
                sd.dims[2, 1] = 0;

            if (hitCoord != 0)
            {
                sd.mask |= 130u;
                sd.dims[1, 1] = 0;

                if (hitFirst == 0 || hitSecond == 0)
                {
                    // If every point was matched and one side ran out of points, that side's
                    // points all lie on the other feature.
                    if (i >= n1 && j >= n2)
                        sd.mask |= 6144u;
                    else if (i >= n1)
                    {
                        sd.mask |= 2048u;
                        sd.dims[2, 1] = 0;
                    }
                    else
                    {
                        sd.mask |= 4096u;
                        sd.dims[1, 2] = 0;
                    }
                }
            }

            if (n1 == n2 && (sd.mask & 2048u) != 0)
            {
                // When the arrays have equal length and every sorted point is equal, the features
                // hold the same vertex set, and bit 64 is set.
                for (k = 0; k < n1 && compare_points(ref xy1[k], ref xy2[k]) == 0; k++) ;
                if (k >= xy1.Length)
                    sd.mask |= 64u;
            }
            return 0;
        }

        internal static int comp_ring(SgShapeRecord feature)
        {
            if (feature.entity != 2 && feature.entity != 4)
                return 0;

            return ((feature.pt[0].x == feature.pt[feature.numofpts - 1].x) &&
                feature.pt[0].y == feature.pt[feature.numofpts - 1].y) ? 1 : 0;
        }

		/// <summary>
		///  Convert single 'plane' units to 'system' units with specified falseorigin and plane values.
		///        The resultant system coordinate is returned through the 'System' variable.
		/// </summary>
		/// <param name="falseOrigin">The falseorigin planar value</param>
		/// <param name="units">The xy units value</param>
		/// <param name="planeValue">The planar value to convert to system units</param>
		/// <param name="SystemValue">
		/// The converted value.  A value of -1 is inserted when the plane value is not known
		/// </param>
		/// <returns>0, or -2021 for an illegal coordinate</returns>
        internal static int convert_single_xy_to_system_value(double falseOrigin, double units, double planeValue, ref long SystemValue)
        {
            double tempsystem;

            // An unknown (NaN) planar coordinate is stored as -1.
            if (Double.IsNaN(planeValue))
            {
                SystemValue = -1;
                return 0;
            }

            // Determine if the conversion results in an illegal coordinate (yielding intCoord<=0)
            tempsystem = (planeValue - falseOrigin) * units + 0.5;
            // Adding 0.5 rounds to the nearest unit when the value is truncated to long. For
            // example, with falseOrigin 0, units 1000 and a plane value of 1.2346, the result is
            // 1235.1 and the stored value is 1235. The result must be greater than 0 and at most
            // 2^53.
            if (tempsystem <= 0 || tempsystem > TrMaxSystemCoord)
                return TrIllegalCoordinates; // error

            SystemValue = (long)tempsystem;
            return 0;
        }  // convert_single_xy_to_system_value()

		/// <summary>
		///  Convert a single 'system' value to 'plane' units with specified falseorigin and units.
		/// </summary>
		/// <param name="falseOrigin">The falseorigin planar value</param>
		/// <param name="units">The units value</param>
		/// <param name="cRound">This is unused</param>
		/// <param name="halfSU">This is unused</param>
		/// <param name="systemValue">The system coordinate</param>
		/// <param name="PlaneValue">
		/// The converted value.  A value of NaN is inserted when the system value is -1</param>
		/// <returns>0</returns>
        internal static int convert_single_z_to_plane_value(double falseOrigin, double units,
                double cRound, double halfSU, long systemValue, ref double PlaneValue)
        {
            int ret = 0;

            //If the systemValue is deemed unknown (-1), then the plane value is NaN
            if (systemValue == -1)
                setDoubleToNaN(ref PlaneValue);
            else
            {
                PlaneValue = ((double)(systemValue)) / units + falseOrigin;
            }

            return ret;
        }

		/// <summary>
		///  Convert a single 'system' ordinate to 'plane' units with specified falseorigin and units.
		/// </summary>
		/// <param name="falseOrigin">The falseorigin planar value i.e the mFalseOrigin</param>
		/// <param name="units">The xyUnits.m value</param>
		/// <param name="cRound">This is unused</param>
		/// <param name="halfSU">This is unused</param>
		/// <param name="systemValue">The system coordinate</param>
		/// <param name="PlaneValue">
		/// The converted value.  A value of -1 is inserted when the system value is -1</param>
		/// <returns>0</returns>
        internal static int convert_single_ordinate_to_plane_value(double falseOrigin, double units, double cRound, double halfSU, double systemValue, ref double PlaneValue)
        {
            int ret = 0;

            //If the systemValue is deemed unknown (-1), then the plane value is -1
            if (systemValue == -1)
                PlaneValue = -1;
            else
            {
                PlaneValue = systemValue / units + falseOrigin;
            }

            return ret;
        }

		/// <summary>
		///  Converts all the 'plane' coordinates of an array of shape points to 'system' units.
		/// </summary>
		/// <param name="coordRef">Coordinate reference</param>
		/// <param name="numPoints">Number of points in the array to be converted.</param>
		/// <param name="i0">the offset of the plane coordinates from the start</param>
		/// <param name="pXYPlane">Plane XY array</param>
		/// <param name="pZPlane">Plane Z array</param>
		/// <param name="pMPlane">Plane M array</param>
		/// <param name="i1">the offset of the system coordinates from the start</param>
		/// <param name="pXYSystem">System XY array</param>
		/// <param name="pZSystem">System Z array</param>
		/// <param name="pMSystem">System M array</param>
		/// <returns>0, or -2021 for an illegal coordinate</returns>
        internal static int convert_plane_to_system(SgCoordRefRecord coordRef, int numPoints, int i0,
            SgSimpleShapePoint[] pXYPlane, double[] pZPlane, double[] pMPlane, int i1,
            SgSimpleIntPoint[] pXYSystem, long[] pZSystem, long[] pMSystem)
        {
            int i;
            // When the two low bits of object_flags are both zero, coordinates are limited to the
            // signed 32-bit range; otherwise they are limited to 2^53.
            long maxCoord = ((coordRef.object_flags & 3) == 0) ? TrMax32BitSystemCoord : TrMaxSystemCoord;

            for (i = 0; i < numPoints; i++)
            {
                if (Double.IsNaN(pXYPlane[i0 + i].x))
                    return TrIllegalCoordinates;

                double tempX = (pXYPlane[i0 + i].x - coordRef.falseX) * coordRef.xyUnits + 0.5;
                if (tempX <= 0 || tempX > maxCoord) // legal value
                    return TrIllegalCoordinates;

                pXYSystem[i1 + i].x = (long)tempX;

                if (Double.IsNaN(pXYPlane[i0 + i].y))
                    return TrIllegalCoordinates;

                double tempY = (pXYPlane[i0 + i].y - coordRef.falseY) * coordRef.xyUnits + 0.5;
                if (tempY <= 0 || tempY > maxCoord) // legal value
                    return TrIllegalCoordinates;

                pXYSystem[i1 + i].y = (long)tempY;
            }

            if (null != pZPlane && null != pZSystem)
            {
                for (i = 0; i < numPoints; i++)
                {
                    if (Double.IsNaN(pZPlane[i0 + i]))
                        return TrIllegalCoordinates;

                    double tempZ = (pZPlane[i0 + i] - coordRef.falseZ) * coordRef.zUnits + 0.5;
                    if (tempZ <= 0 || tempZ > maxCoord) // legal value
                        return TrIllegalCoordinates;

                    pZSystem[i1 + i] = (long)tempZ;
                }
            }
            else if (null != pZSystem)
            {
                // When no plane z values are given, the z output is filled with zeros.
                for (i = 0; i < numPoints; i++)
                    pZSystem[i1 + i] = 0;
            }

            if (null != pMPlane && null != pMSystem)
            {
                for (i = 0; i < numPoints; i++)
                {
                    // A NaN measure is allowed and stored as -1, whereas a NaN x, y or z is
                    // rejected.
                    if (!Double.IsNaN(pMPlane[i0 + i]))
                    {
                        double tempM = (pMPlane[i0 + i] - coordRef.falseM) * coordRef.mUnits + 0.5;
                        if (tempM <= 0 || tempM > maxCoord) // legal value
                            return TrIllegalCoordinates;

                        pMSystem[i1 + i] = (long)tempM;
                    }
                    else
                        pMSystem[i1 + i] = -1;
                }
            }
            else if (null != pMSystem)
            {
                // M not in use, store unknown values.
                for (i = 0; i < numPoints; i++)
                    pMSystem[i1 + i] = -1;
            }

            return 0;
        }

		/// <summary>
		///  Converts all the 'system' coordinates of an array of shape points to 'plane' units,
		///  optionally in reverse order.
		/// </summary>
		/// <returns>0</returns>
        internal static int convert_system_to_plane(SgCoordRefRecord coordRef, int numPoints, int reverse, int i0,
            SgSimpleIntPoint[] pXYSystem, long[] pZSystem, long[] pMSystem, int i1,
            SgSimpleShapePoint[] pXYPlane, double[] pZPlane, double[] pMPlane)
        {
            int i, j, start, step;

            // Only the source index j runs backward; the output is always written from i1 upward.
            if (1 == reverse)
            {
                start = numPoints - 1;
                step = -1;
            }
            else
            {
                start = 0;
                step = 1;
            }

            for (i = 0, j = start; i < numPoints; i++, j += step)
            {
                pXYPlane[i1 + i].x = pXYSystem[i0 + j].x / coordRef.xyUnits + coordRef.falseX;
                pXYPlane[i1 + i].y = pXYSystem[i0 + j].y / coordRef.xyUnits + coordRef.falseY;
            }

            if (null != pZPlane && null != pZSystem)
            {
                for (i = 0, j = start; i < numPoints; i++, j += step)
                    pZPlane[i1 + i] = pZSystem[i0 + j] / coordRef.zUnits + coordRef.falseZ;
            }
            else if (null != pZPlane)
            {
                for (i = 0; i < numPoints; i++)
                    pZPlane[i1 + i] = 0;
            }

            if (null != pMPlane && null != pMSystem)
            {
                for (i = 0, j = start; i < numPoints; i++, j += step)
                {
                    // A negative system measure stands for an unknown value and converts back to
                    // NaN.
                    if (pMSystem[i0 + j] > -1)
                        pMPlane[i1 + i] = pMSystem[i0 + j] / coordRef.mUnits + coordRef.falseM;
                    else
                        setDoubleToNaN(ref pMPlane[i1 + i]);
                }
            }
            else if (null != pMPlane)
            {
                for (i = 0; i < numPoints; i++)
                    setDoubleToNaN(ref pMPlane[i1 + i]);
            }

            return 0;
        } // convert_system_to_plane

		/// <summary>
		///  Converts an envelope in plane units to an envelope of system units
		///     Now handles NaN'd -1 values. accepts SgShapeEnvelope NOT SgShapeEnvelope3D
		/// </summary>
		/// <param name="coordRef">Coordinate reference</param>
		/// <param name="pPlanarEnvelope">An envelope containing plane units</param>
		/// <param name="pSystemEnvelope">
		/// An envelope containing system 64 bit coordinates.
		///              the contents are overwritten by this method</param>
		/// <returns>0, or -2021 for an illegal coordinate</returns>
        internal static int convert_plane_to_system_envelope(SgCoordRefRecord coordRef, SgShapeEnvelope pPlanarEnvelope, ref ENVELOPE pSystemEnvelope)
        {
            int status;

            // An inverted envelope means an empty envelope, so the output is reset instead of
            // converted.
            if ((pPlanarEnvelope.minx > pPlanarEnvelope.maxx) || (pPlanarEnvelope.miny > pPlanarEnvelope.maxy))
            {
                initEmptyEnvelope(ref pSystemEnvelope);
                return 0;
            }

            status = convert_single_xy_to_system_value(
                            coordRef.falseX, coordRef.xyUnits,
                            pPlanarEnvelope.minx, ref pSystemEnvelope.minx);
            if (0 != status) return status;

            status = convert_single_xy_to_system_value(
                            coordRef.falseY, coordRef.xyUnits,
                            pPlanarEnvelope.miny, ref pSystemEnvelope.miny);
            if (0 != status) return status;

            status = convert_single_xy_to_system_value(
                            coordRef.falseX, coordRef.xyUnits,
                            pPlanarEnvelope.maxx, ref pSystemEnvelope.maxx);
            if (0 != status) return status;

            status = convert_single_xy_to_system_value(
                            coordRef.falseY, coordRef.xyUnits,
                            pPlanarEnvelope.maxy, ref pSystemEnvelope.maxy);
            if (0 != status) return status;

            return 0;
        } // convert_plane_to_system_envelope()

		/// <summary>
		///  Converts an envelope in system units to an envelope of plane units
		///   Handles NaN -1 values, accepts  SgShapeEnvelope NOT SgShapeEnvelope3D
		/// </summary>
		/// <param name="coordRef">Coordinate reference</param>
		/// <param name="pSystemEnvelope">System envelope</param>
		/// <param name="pPlanarEnvelope">
		/// An envelope containing plane units.
		///              the contents are overwritten by this method</param>
		/// <returns>0</returns>
        internal static int convert_system_to_plane_envelope(SgCoordRefRecord coordRef, ENVELOPE pSystemEnvelope, ref SgShapeEnvelope pPlanarEnvelope)
        {
            if ((pSystemEnvelope.minx > pSystemEnvelope.maxx) || (pSystemEnvelope.miny > pSystemEnvelope.maxy))
            {
                initEmptyEnvelope(ref pPlanarEnvelope);
                return 0;
            }

            // The z routine is used here because it turns -1 into NaN, which keeps unknown
            // envelope values as NaN in plane units.
            convert_single_z_to_plane_value(
                            coordRef.falseX, coordRef.xyUnits, coordRef.xyCRound, coordRef.xyHalfSU,
                            pSystemEnvelope.minx, ref pPlanarEnvelope.minx);

            convert_single_z_to_plane_value(
                            coordRef.falseY, coordRef.xyUnits, coordRef.xyCRound, coordRef.xyHalfSU,
                            pSystemEnvelope.miny, ref pPlanarEnvelope.miny);

            convert_single_z_to_plane_value(
                            coordRef.falseX, coordRef.xyUnits, coordRef.xyCRound, coordRef.xyHalfSU,
                            pSystemEnvelope.maxx, ref pPlanarEnvelope.maxx);

            convert_single_z_to_plane_value(
                            coordRef.falseY, coordRef.xyUnits, coordRef.xyCRound, coordRef.xyHalfSU,
                            pSystemEnvelope.maxy, ref pPlanarEnvelope.maxy);

            return 0;
        } // convert_system_to_plane_envelope()

        /// <summary>
        ///  This is used in the conversion 
        /// </summary>
        /// <param name="units"></param>
        /// <param name="rCRound"></param>
        internal static void ComputeRounding(double units, ref double rCRound)
        {
            if (1 >= units)
                rCRound = 1;
            else
                rCRound = System.Math.Pow(10.0, -(int)(System.Math.Log10(units - 1) + 1));
        } // ComputeRounding

        /// <summary>
        ///  This is used in the conversion 
        /// </summary>
        /// <param name="cRound"></param>
        /// <param name="rHalfSU"></param>
        internal static void computeHalfStorageUnit(double cRound, ref double rHalfSU)
        {
            // Half of the rounding step. For example, a cRound of 0.001 gives 0.0005.
            rHalfSU = cRound / 2;
        }	// computeHalfStorageUnit

        /// <summary>
        /// Computes the vertex data of a feature, tests it and stores it back in the feature,
        /// rebuilding the feature when the test asks for it.
        /// </summary>
        /// <param name="feature"></param>
        /// <returns>0 or an error code</returns>
        internal static int comp_vertices(SgShapeRecord feature)
        {
            int retVal = 0;
            VDATA vc = new VDATA();
            vc.feat = feature;

            if (feature == null)
                return TrNullFeature;

            retVal = check_feature(feature);
            if (retVal != 0)
                return retVal;

            // Entity types 0 to 2 have no rings or paths to check, so their vertices are stored
            // directly.
            int entityType = feature.entity & 255;
            if (entityType >= 0 && entityType <= 2)
                return store_vertices(ref vc);

            vc.isarea = ((feature.entity & 255) == 8) ? 1 : 0;
            if (vc.isarea != 0)
            {
                retVal = check_rings_closed(feature);
                if (retVal != 0)
                    return retVal;
            }

            retVal = comp_polyline_vertices(ref vc);
            if (retVal != 0)
                return retVal;

            if (vc.isarea != 0)
            {
                // A vertical step in an area has no planar extent, so the area is rejected before
                // its shells are tested.
                if (vc.vertical != 0)
                    return TrVerticalArea;

                // Areas are always tested in XY, even when z values are present; z only serves to
                // check for vertical shells.
                vc.vf_ltest = new vf_ltest_delegate(vf_ltest_xy);
                if (vc.zbase != null)
                {
                    int shellCount = vc.shells;
                    for (int i = 0; i < shellCount; i++)
                    {
                        SHELL shell = vc.shellbase[i];
                        if (check_vertical_shell(shell.ifirst, shell.ilast, ref vc) != 0)
                            return TrOpenShell;
                    }
                }
            }
            else
            {
                if (vc.zbase != null)
                    vc.vf_ltest = new vf_ltest_delegate(vf_ltest_xyz);
                else
                    vc.vf_ltest = new vf_ltest_delegate(vf_ltest_xy);
            }

            vc.rebuild = 0;
            retVal = test_vertices(ref vc);
            if (retVal != 0)
                return retVal;

            if (vc.rebuild == 0)
            {
                if (vc.isarea != 0 && vc.shells > 1)
                {
                    retVal = check_shells(ref vc);
                    if (retVal != 0)
                    {
                        // A positive result from check_shells is mapped to the single bad-shells
                        // code, while negative codes are passed through unchanged.
                        if (retVal > 0)
                            retVal = TrBadShells;
                        return retVal;
                    }
                }
                return store_vertices(ref vc);
            }

            // The feature is rebuilt only when test_vertices asks for it; after a rebuild, area
            // shells are oriented again and the feature is marked as checked.
            retVal = rebuild_vertices(ref vc);
            if (retVal == 0)
                retVal = store_vertices(ref vc);
            if (vc.isarea != 0)
                orient_shells(feature);
            set_feature_checked(feature, 1);

            return retVal;
        }	// comp_vertices

        /// <summary>
        /// Fills the vertex data of a feature with its points, shells, paths and groups.
        /// </summary>
        /// <param name="vc"></param>
        /// <returns>0 for success, or an error code</returns>
        internal static int comp_polyline_vertices(ref VDATA vc)
        {
            SgShapeRecord feature = vc.feat;
            SE_FSPEC spec = new SE_FSPEC();
            int retval;

            retval = determineFeatureSpec(feature, ref spec);
            if (retval != 0) return retval;

            vc.pbase = feature.pt;
            vc.points = feature.numofpts;
            vc.zbase = feature.zpt;
            vc.mbase = feature.mval;
            vc.flag = new sbyte[vc.points];
            // A polyline gets one shell per part and an area gets one per ring, so the larger of
            // the two counts is enough for either kind.
            vc.shellbase = new SHELL[System.Math.Max(spec.pieces, spec.shells)];

            // Compute the shells of every part
            retval = comp_Polyline_Paths(ref vc);
            if (retval != 0) return retval;

            // pathbase is allocated only after the shells are known, because
            // comp_Polyline_Vertices walks shellbase to fill it.
            vc.pathbase = new DPATH[spec.paths];

            // Compute the paths of every shell and their quadrants
            retval = comp_Polyline_Vertices(ref vc);
            if (retval != 0) return retval;

            vc.groupbase = new GROUP[spec.paths];

            // Allocate and comp group info
            retval = compute_GROUP(ref vc);
            if (retval != 0) return retval;

            return 0;
        } // comp_polyline_vertices

        /// <summary>
        /// Counts the parts, rings and paths of a feature. Parts are separated by a (-1, 0) point.
        /// </summary>
        /// <param name="feat"></param>
        /// <param name="spec"></param>
        /// <returns>0, or -2030 for a ring that is not closed</returns>
        internal static int determineFeatureSpec(SgShapeRecord feat, ref SE_FSPEC spec)
        {
            int currentPoint, lastPoint;
            SgSimpleIntPoint[] xyPoints = feat.pt;

            currentPoint = 0;
            lastPoint = feat.numofpts - 1;

            spec.paths = 0;
            spec.shells = 0;
            spec.pieces = 0;

            while (currentPoint < lastPoint)
            {
                int path, ptno;

                // Scan for the part separator, a point whose x is -1 and whose y is 0; the point
                // just before the last point is the last one that can be tested.
                for (ptno = currentPoint + 1; ptno < lastPoint &&
                        (xyPoints[ptno].x != -1 || xyPoints[ptno].y != 0); ptno++) ;

                // When a separator was found, step back so that ptno is the last real vertex of
                // the part rather than the separator itself.
                if (ptno < lastPoint) ptno--; // pt that had the separator, no longer is valid

                spec.pieces++;

                for (int pno = currentPoint; pno < ptno; pno = path)
                {
                    if ((feat.entity & 255) == 8)
                    {
                        // A ring ends at the first later point equal to its start point; if no
                        // point matches within the part, the ring is open.
                        for (path = pno + 1; (path <= ptno) && !((xyPoints[pno].x == xyPoints[path].x) && (xyPoints[pno].y == xyPoints[path].y)); path++)
                        {
                        }

                        if (path > ptno)
                        { // polygon open
                            return TrOpenShell;
                        }

                        spec.shells++; /* a ring */

                        // skip past the duplicate pt that closed the shell
                        path++;
                    }
                    else
                        path = ptno + 1;    // for polylines

                    // The path count must match what comp_Polyline_Vertices produces, because
                    // pathbase and groupbase are sized from spec.paths.
                    spec.paths += comp_polyline_paths_num(xyPoints, feat.zpt, pno, path - pno);
                }

                // Adding 2 steps over both the part's last vertex and the separator point. For
                // example, with a separator at index 5, ptno is 4 and the next part starts at 6.
                currentPoint = ptno + 2; // skips over separator
            }

            return 0;
        }  // determineFeatureSpec

        /// <summary>
        /// Computes the shells of every part of the feature, their areas and types for areas.
        /// </summary>
        /// <param name="vc"></param>
        /// <returns>0, or -2030 for a ring that is not closed</returns>
        internal static int comp_Polyline_Paths(ref VDATA vc)
        {
            int pno, ptno, ptIndex, partNo, lastPt;
            SgShapeRecord feature = vc.feat;
            SgSimpleIntPoint[] shellPoints = vc.pbase;

            partNo = 0;
            pno = 0;
            lastPt = vc.points - 1;

            vc.shells = 0;

            while (pno < lastPt)
            {
                // Only features flagged with bit 256 can hold part separators; any other feature
                // is treated as a single part ending at the last point.
                if ((feature.entity & 256) != 0)
                {
                    for (ptno = pno + 1; ptno < lastPt &&
                        (shellPoints[ptno].x != -1 || shellPoints[ptno].y != 0); ptno++) ;

                    if (ptno < lastPt)
                    {
                        // Flag 16 marks the separator vertex, so later vertex passes can tell it
                        // apart from a real point.
                        vc.flag[ptno] = 16;
                        ptno--;
                    }
                }
                else
                {
                    ptno = lastPt;
                }

                while (pno < ptno)
                {
                    if (vc.isarea != 0)
                    {
                        for (ptIndex = pno + 1; (ptIndex <= ptno)
                            && !((shellPoints[pno].x == shellPoints[ptIndex].x) && (shellPoints[pno].y == shellPoints[ptIndex].y));
                            ptIndex++)
                        {
                        }

                        if (ptIndex > ptno)
                        { // polygon open
                            return TrOpenShell;
                        }

                        vc.shellbase[vc.shells].area = comp_shell_area(shellPoints, pno, ptIndex);
                        // The sign of the shell area decides the shell type: 2 for a positive area
                        // and 1 otherwise.
                        vc.shellbase[vc.shells].type = (ushort)((vc.shellbase[vc.shells].area > 0) ? 2 : 1);
                    }
                    else
                        ptIndex = ptno;

                    vc.shellbase[vc.shells].ifirst = pno;
                    vc.shellbase[vc.shells].ilast = ptIndex;
                    vc.shellbase[vc.shells].shellno = (uint)vc.shells;
                    vc.shellbase[vc.shells].partno = (uint)partNo;
                    vc.shells = vc.shells + 1;

                    // For a polyline ptIndex equals ptno, so this ends the inner loop after one
                    // shell per part.
                    pno = ptIndex + 1; // skip past the pt that closed the shell
                }

                // Adding 2 skips both the closing point of the last shell and the separator point.
                pno = ptno + 2; // skips over separator
                partNo++;
            }

            vc.parts = partNo;

            return 0;
        } // comp_Polyline_Paths

        /// <summary>
        /// Splits every shell into paths that stay in one quadrant and computes those quadrants.
        /// </summary>
        /// <param name="vc"></param>
        /// <returns>0</returns>
        internal static int comp_Polyline_Vertices(ref VDATA vc)
        {
            DPATH[] paths = vc.pathbase;
            long dx, dy, dz;
            int baseno, referencePt, shellNo, tmp, pathCount;
            SgSimpleIntPoint[] shellPoints = vc.pbase;
            long[] shellZPoints = vc.zbase;
            int deltaZIndex = 0;

            pathCount = 0;

            vc.vertical = 0;

            for (shellNo = 0; shellNo < vc.shells; shellNo++)
            {
                vc.shellbase[shellNo].ifirstpath = pathCount;

                baseno = vc.shellbase[shellNo].ifirst;

                referencePt = vc.shellbase[shellNo].ilast;

                // Each pass starts a new path at baseno and extends it while consecutive steps
                // keep the same quadrant, so every shell is cut into monotone paths.
                for (; baseno < referencePt; )
                {
                    paths[pathCount].ifirst = baseno;

                    dx = shellPoints[baseno + 1].x - shellPoints[baseno].x;
                    dy = shellPoints[baseno + 1].y - shellPoints[baseno].y;

                    if (shellZPoints != null)
                    {
                        // deltaZIndex follows baseno so that the z comparisons in cases 4 and 5
                        // read the same vertices as the XY comparisons.
                        deltaZIndex = baseno;
                        dz = shellZPoints[deltaZIndex + 1] - shellZPoints[deltaZIndex];
                        deltaZIndex++;
                    }
                    else
                        dz = 0;

                    // Quadrant codes: 0 for x rising with y not falling, 1 for y rising with x not
                    // rising, 2 for x falling with y not rising, 3 for y falling with x not
                    // falling; 4 and 5 mark a zero-length XY step whose z falls or does not fall.
                    if (dx != 0)
                        tmp = (dx < 0) ? ((dy <= 0) ? 2 : 1) : ((dy >= 0) ? 0 : 3);
                    else if (dy != 0)
                        tmp = (dy <= 0) ? 3 : 1;
                    else
                        tmp = (dz >= 0) ? 5 : 4;

                    paths[pathCount].quad = (ushort)tmp;
                    paths[pathCount].shell = (uint)shellNo;
                    baseno++;

                    switch (paths[pathCount].quad)
                    {
                        case 0:
                            for (; (baseno < referencePt) && (shellPoints[baseno + 1].x > shellPoints[baseno].x)
                                && (shellPoints[baseno + 1].y >= shellPoints[baseno].y); baseno++) ;
                            break;

                        // A path stays in quadrant 1 while each step does not increase x and
                        // strictly increases y, matching how the starting quadrant was chosen
                        // above.
                        case 1:
                            for (; (baseno < referencePt) && (shellPoints[baseno + 1].x <= shellPoints[baseno].x)
                                && (shellPoints[baseno + 1].y > shellPoints[baseno].y); baseno++) ;
                            break;

                        case 2:
                            for (; (baseno < referencePt) && (shellPoints[baseno + 1].x < shellPoints[baseno].x)
                                && (shellPoints[baseno + 1].y <= shellPoints[baseno].y); baseno++) ;
                            break;

                        case 3:
                            for (; (baseno < referencePt) && (shellPoints[baseno + 1].x >= shellPoints[baseno].x)
                                && (shellPoints[baseno + 1].y < shellPoints[baseno].y); baseno++) ;
                            break;

                        // A repeated XY point means the step is purely in z; such a step sets the
                        // vertical flag, and comp_vertices rejects an area with a vertical step.
                        case 4:
                            vc.vertical = 1;
                            for (; (baseno < referencePt) &&
                                ((shellPoints[baseno + 1].x == shellPoints[baseno].x) &&
                                (shellPoints[baseno + 1].y == shellPoints[baseno].y)) &&
                                (shellZPoints[deltaZIndex + 1] < shellZPoints[deltaZIndex]);
                                baseno++, deltaZIndex++) ;
                            break;

                        case 5:
                            vc.vertical = 1;
                            for (; (baseno < referencePt) &&
                                ((shellPoints[baseno + 1].x == shellPoints[baseno].x) &&
                                (shellPoints[baseno + 1].y == shellPoints[baseno].y)) &&
                                (shellZPoints == null || shellZPoints[deltaZIndex + 1] >= shellZPoints[deltaZIndex]);
                                baseno++, deltaZIndex++) ;
                            break;
                    }

                    // ilast is the vertex where the path stops, which is also the ifirst of the
                    // next path, so adjacent paths share one vertex.
                    paths[pathCount].ilast = baseno;
                    pathCount++;
                }

                // ifirstpath and ilastpath form a half-open range of path indexes belonging to
                // this shell.
                vc.shellbase[shellNo].ilastpath = pathCount;
            }

            vc.paths = pathCount;

            return 0;
        } // comp_Polyline_Vertices

        #endregion Procedures
    }
}
