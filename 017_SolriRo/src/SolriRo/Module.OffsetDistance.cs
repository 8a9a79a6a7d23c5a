/*
 * Builds the outline of a buffered shape from offset pieces, and measures the minimum distance
 * between two features. ConnectOffsets walks the pieces in offsetbase, trims each line or arc at
 * its nearest crossing with a later piece, and writes the surviving vertices into destination.
 * LIB_DistanceBetweenFeatures prepares shell, group and path structures for each feature and then
 * hands a shared DISTINFO to DistShellCnvx, DistOneCnvx or DistStandard. Those searches only lower
 * its mindist2, the smallest squared distance found so far. WINDOW_DIST and LIB_PathPathIntersects
 * provide their pruning and crossing tests, and each search stops as soon as mindist2 reaches
 * zero.
 */
namespace SolriRo
{
    using System;
    using System.Linq;

    internal partial class Module
    {
        /// <summary>
        /// Each offsetbase entry starts a piece that ends at the next entry's pt. Connection 1
        /// makes it a straight segment and connection 2 an arc around
        /// centerpoint[entry.centerpoint] with entry.radius. On reaching an entry with connection
        /// 0, the last written point is dropped. Returns the number of points written into
        /// destination, or -2012 as soon as destination cannot hold more.
        /// </summary>
        static internal System.Int32 ConnectOffsets( SgSimpleIntPoint[] destination, Int32 max_dest_pts, SE_CIRCLE_TEMPLATE ct, Double buffer_distance, OFFSETPT[] offsetbase, Int32 ilastoffset, SgSimpleIntPoint[] centerpoint, Int32 close_concave_gaps)
        {
            Int32 i = default(Int32), index, dest_ptcon, ncp, range1, range2, b;
            Int64 xdiff;
            Int32 status;
            Double t, u;
            Int32 call_type;
            Double distsq_in, diffx, distsq = default(Double);
            Int32 sc;
            ENVELOPE winline = default(ENVELOPE), win1 = default(ENVELOPE);
            POSARC arcdef1 = default(POSARC), arcdef2 = default(POSARC);
            SgSimpleIntLine l1 = default(SgSimpleIntLine), l2 = default(SgSimpleIntLine);
            SgSimpleIntPoint nextoutputpoint = new SgSimpleIntPoint();
            SgSimpleIntPoint[] isects;
            Int64 maxdistsqfornear;

            // Headroom kept free for one arc drawn by DrawArc; for example, 36 rays gives 36 / 2 +
            // 3 = 21 slots.
            ncp = ct.rays / 2 + 3;
            // Used below as a plain coordinate margin rather than a squared value. With
            // buffer_distance 100 it is (Int64)(101 + 2) = 103, which lets an arc whose center
            // sits about one radius outside a window still count as near.
            maxdistsqfornear = (Int64)(buffer_distance * 1.01 + 2.0); //2.0 for rounding to int distance.
            isects = new SgSimpleIntPoint[2];

            // Reserve all of the points we can get away with.
            range2 = max_dest_pts - 1;
            // An arc may only start while dest_ptcon is at most range1, so DrawArc always has ncp
            // slots before range2.
            range1 = range2 - ncp;
            dest_ptcon = 0;
            // dest_ptcon always indexes the last point written, so it also serves as the start of
            // the piece now being built.
            destination[dest_ptcon] = offsetbase[0].pt; // First offset point is any central point.
            // Each pass handles one run of pieces, from bpr up to the next edge point. bpr
            // advances only at the end of the inner loop.
            for (int bpr = 0; bpr < ilastoffset;)
            {
                // b becomes the first entry after bpr with a nonzero edge_point, or ilastoffset if
                // there is none.
                for (b = bpr + 1; (b < ilastoffset) && (offsetbase[b].edge_point == 0); ++b) ;
                // The run is cut short at the lowest arc entry whose center gives a negative DOTPT
                // against the centers of bpr and b. Pieces beyond that entry are then not examined
                // together with this run.
                for (i = b - 1; i > bpr; i--)
                {
                    if (offsetbase[i].connection == 2 && DOTPT(ref centerpoint[offsetbase[bpr].centerpoint], ref centerpoint[offsetbase[b].centerpoint], ref centerpoint[offsetbase[i].centerpoint]) < 0.0)
                        b = i;
                }
                // i is the exclusive bound for candidate pieces. Except at the very end, it
                // includes the piece starting at b so the run can be trimmed against it.
                if (b >= ilastoffset) 
                { 
                    i = b; 
                } 
                else 
                { 
                    i = b + 1; 
                }

                for( ; bpr < b; )
                {
                    // A connection-0 entry emits nothing and steps the output back by one point.
                    if (offsetbase[bpr].connection == 0)
                    {
                        dest_ptcon--;
                        bpr++;
                        continue;
                    }
                    // Untrimmed, the piece ends at the next entry's point. An intersection found
                    // below replaces this end.
                    nextoutputpoint = offsetbase[bpr + 1].pt; // Diagonal connector.
                    // The piece has zero length because the last written point already equals its
                    // end, so it is skipped.
                    if ((destination[dest_ptcon].x == nextoutputpoint.x) && (destination[dest_ptcon].y == nextoutputpoint.y))
                    {
                        bpr++;
                        continue;
                    }
                    sc = bpr + 1;
                    // For an arc, an immediately following line entry is not tested as a
                    // candidate.
                    if (offsetbase[bpr].connection == 2)
                    {                       // Arc case.
                        if (offsetbase[sc].connection == 1)
                            sc++;

                        arcdef1.center = centerpoint[offsetbase[bpr].centerpoint];
                        arcdef1.radius = offsetbase[bpr].radius;
                    }
                    // distsq serves as a flag, not a distance: nonzero means the current piece's
                    // geometry and window must be rebuilt because its end point changed.
                    distsq = 1.0;

                    call_type = -1;
                    // Skips candidates whose entry has connection 0.
                    for (; (sc < i) &&
                       ((offsetbase[sc].connection == 0) ||
                       ((destination[dest_ptcon].x == nextoutputpoint.x) && (destination[dest_ptcon].y == nextoutputpoint.y)));)
                    {
                        sc++;
                    }
                    // Tests every later piece of the run against the current piece, which may be
                    // shortened each time a crossing is found.
                    for (; (sc < i);)
                    {
                        // Rebuilds l1 or arcdef1 from the last written point to the current end,
                        // along with the bounding window. This happens only after a trim, since
                        // distsq is cleared here.
                        if (distsq != 0.0)
                        {
                            distsq = 0.0;
                            if (offsetbase[bpr].connection == 1)
                            {
                                l1.p1 = destination[dest_ptcon];
                                l1.p2 = nextoutputpoint; 
                                winline.minx = Math.Min(l1.p1.x, l1.p2.x);
                                winline.maxx = Math.Max(l1.p1.x, l1.p2.x);
                                winline.miny = Math.Min(l1.p1.y, l1.p2.y);
                                winline.maxy = Math.Max(l1.p1.y, l1.p2.y);
                            }
                            else
                            {                   // Arc case.
                                arcdef1.p1 = destination[dest_ptcon];
                                arcdef1.p2 = nextoutputpoint;
                                ComputeWindow(ref arcdef1, ref winline);
                            }
                        }
                        // Builds the candidate piece from entry sc to entry sc + 1, with its
                        // bounding window in win1.
                        if (offsetbase[sc].connection == 1)
                        {
                            l2.p1 = offsetbase[sc].pt; 
                            l2.p2 = offsetbase[sc + 1].pt;
                            win1.minx = Math.Min(l2.p1.x, l2.p2.x);
                            win1.maxx = Math.Max(l2.p1.x, l2.p2.x);
                            win1.miny = Math.Min(l2.p1.y, l2.p2.y);
                            win1.maxy = Math.Max(l2.p1.y, l2.p2.y);
                        }
                        else
                        {                      // Arc case.
                            arcdef2.p1 = offsetbase[sc].pt; 
                            arcdef2.p2 = offsetbase[sc + 1].pt;
                            arcdef2.center = centerpoint[offsetbase[sc].centerpoint];
                            arcdef2.radius = offsetbase[sc].radius;
                            ComputeWindow(ref arcdef2, ref win1);
                        }
                        // When the current window lies wholly right of the candidate, the scan
                        // jumps ahead instead of testing intersections. A line stops the jump once
                        // one endpoint reaches winline.minx. An arc stops it once its center is
                        // within the margin of that edge.
                        xdiff = winline.minx - win1.maxx;
                        if (xdiff > 0)
                        { // Windows don't overlap, so try and jump shells or groups.
                            xdiff = winline.minx - maxdistsqfornear;
                            ++sc;
                            while (sc < i)
                            {
                                if ((offsetbase[sc].connection == 1) && ((offsetbase[sc].pt.x >= winline.minx) || (offsetbase[sc + 1].pt.x >= winline.minx))) break;
                                else if ((offsetbase[sc].connection == 2) && (centerpoint[offsetbase[sc].centerpoint].x >= xdiff)) break;
                                ++sc;
                            }
                        }
                        else if (winline.miny > win1.maxy)
                        {
                            // The next three branches apply the same jump when the current window
                            // lies wholly above, left of, or below the candidate, each comparing
                            // against the facing edge of winline.
                            xdiff = winline.miny - maxdistsqfornear;
                            ++sc;
                            while (sc < i)
                            {
                                if ((offsetbase[sc].connection == 1) && ((offsetbase[sc].pt.y >= winline.miny) || (offsetbase[sc + 1].pt.y >= winline.miny))) break;
                                else if ((offsetbase[sc].connection == 2) && (centerpoint[offsetbase[sc].centerpoint].y >= xdiff)) break;
                                ++sc;
                            }
                        }
                        else if (winline.maxx < win1.minx)
                        {
                            xdiff = winline.maxx + maxdistsqfornear;
                            ++sc;
                            while (sc < i)
                            {
                                if ((offsetbase[sc].connection == 1) && ((offsetbase[sc].pt.x <= winline.maxx) || (offsetbase[sc + 1].pt.x <= winline.maxx))) break;
                                else if ((offsetbase[sc].connection == 2) && (centerpoint[offsetbase[sc].centerpoint].x <= xdiff)) break;
                                ++sc;
                            }
                        }
                        else if (winline.maxy < win1.miny)
                        {
                            xdiff = winline.maxy + maxdistsqfornear;
                            ++sc;
                            while (sc < i)
                            {
                                if ((offsetbase[sc].connection == 1) && ((offsetbase[sc].pt.y <= winline.maxy) || (offsetbase[sc + 1].pt.y <= winline.maxy))) break;
                                else if ((offsetbase[sc].connection == 2) && (centerpoint[offsetbase[sc].centerpoint].y <= xdiff)) break;
                                ++sc;
                            }
                        }
                        else
                        {
                            // OR-ing the two connection codes selects the case: 1 for line with
                            // line, 2 for arc with arc, and 3 for a mix of line and arc.
                            switch (offsetbase[bpr].connection | offsetbase[sc].connection)
                            {
                                case 1:
                                    // A positive result means at least one crossing. After the
                                    // decrement, index 1 means two crossings were returned in
                                    // isects.
                                    index = SegmentInt(ref l1, ref l2, isects);
                                    if (index > 0)
                                    {
                                        index--;                      // Zero based for report on first occurrence.
                                        // Keeps the crossing closer to the piece's start. For
                                        // example, with the start at (0,0) and crossings at (10,0)
                                        // and (4,0), 100 is not less than 16, so index stays 1 and
                                        // (4,0) is used.
                                        if (index != 0)
                                        {
                                            t = (Double)isects[0].x - destination[dest_ptcon].x;
                                            u = (Double)isects[0].y - destination[dest_ptcon].y;
                                            distsq_in = t * t + u * u;
                                            t = (Double)isects[1].x - destination[dest_ptcon].x;
                                            u = (Double)isects[1].y - destination[dest_ptcon].y;
                                            if ((t * t + u * u) > distsq_in) // t, u, isects, and nextoutputpoint are in same projection.
                                                index--;    // Replace with closest distance.
                                        }

                                        // The current piece is trimmed to end at the crossing.
                                        // call_type records the candidate so output resumes from
                                        // it, and distsq forces the window to be rebuilt.
                                        nextoutputpoint = isects[index];
                                        call_type = sc;
                                        distsq = 1.0;
                                    }
                                    else if ((sc - bpr == 2) && (close_concave_gaps !=0))
                                    {
                                        diffx = DIST(ref l1.p2, ref l2.p1);
                                        if ((diffx < DIST(ref l1.p1, ref l1.p2)) && (diffx < DIST(ref l2.p1, ref l2.p2)) && (diffx < buffer_distance))
                                        {
                                            // Joins the two ends at their rounded midpoint; ends
                                            // at x = 10 and x = 13 give (10 + 13 + 1) / 2 = 12.
                                            nextoutputpoint.x = (l1.p2.x + l2.p1.x + 1) / 2;
                                            nextoutputpoint.y = (l1.p2.y + l2.p1.y + 1) / 2;
                                            call_type = sc;
                                            distsq = 1.0;
                                        }
                                    }
                                    break;
                                case 2:
                                    // For two arcs, the first crossing returned is used with no
                                    // nearest-point choice.
                                    if (ArcArcInt(ref arcdef1, ref arcdef2, isects) > 0)
                                    {
                                        nextoutputpoint = isects[0];
                                        call_type = sc;
                                        distsq = 1.0;
                                    }
                                    break;
                                case 3:
                                    // When the current piece is a line, the nearer of two
                                    // crossings is chosen, as above. When it is an arc, the first
                                    // crossing returned is used.
                                    if (offsetbase[bpr].connection == 1)
                                    {
                                        index = SegmentArcInt(ref l1, ref arcdef2, isects);
                                        if (index > 0)
                                        {
                                            index--;
                                            if (index != 0)
                                            {
                                                t = (Double)isects[0].x - destination[dest_ptcon].x;
                                                u = (Double)isects[0].y - destination[dest_ptcon].y;
                                                distsq_in = t * t + u * u;
                                                t = (Double)isects[1].x - destination[dest_ptcon].x;
                                                u = (Double)isects[1].y - destination[dest_ptcon].y;
                                                if ((t * t + u * u) > distsq_in) // t, u, isects, and nextoutputpoint are in same projection.
                                                    index--;    // Replace with closest distance.
                                            }
                                            nextoutputpoint = isects[index];
                                            call_type = sc;
                                            distsq = 1.0;
                                        }
                                    }
                                    else if (SegmentArcInt(ref l2, ref arcdef1, isects) > 0)
                                    {
                                        nextoutputpoint = isects[0];
                                        call_type = sc;
                                        distsq = 1.0;
                                    }
                                    break;
                            }// End Arc stuff.
                            // Moves past a candidate whose window overlapped, whether or not it
                            // crossed.
                            sc++;
                        }
                        // If the piece was trimmed back to its own start point, this skips the
                        // remaining candidates and ends the scan.
                        for (; (sc < i) &&
                          ((offsetbase[sc].connection == 0) ||
                          ((destination[dest_ptcon].x == nextoutputpoint.x) && (destination[dest_ptcon].y == nextoutputpoint.y)));)
                            sc++;
                    } // end for

                    // Only a piece of nonzero length produces output.
                    if ((destination[dest_ptcon].x != nextoutputpoint.x) || (destination[dest_ptcon].y != nextoutputpoint.y))
                    {
                        if (offsetbase[bpr].connection == 1)
                        {
                            // A line adds a single point, so it only needs one slot below range2.
                            if (dest_ptcon >= range2)
                            {
                                return -2012;
                            }
                            dest_ptcon++;
                            destination[dest_ptcon] = nextoutputpoint;
                        }
                        else if (offsetbase[bpr].connection == 2)
                        {
                            // An arc must start no later than range1 so its drawn points fit.
                            if (dest_ptcon > range1)
                            {
                                return -2012;
                            }
                            // DrawArc fills destination after dest_ptcon, up to range2, and
                            // returns a count or -2012.
                            xdiff = DrawArc(ref destination[dest_ptcon], ref nextoutputpoint, ref centerpoint[offsetbase[bpr].centerpoint], arcdef1.radius, ct, destination, dest_ptcon, range2);
                            if (xdiff == -2012)
                            {
                                return -2012;
                            }
                            // A count below ncp advances dest_ptcon over the drawn points.
                            // Otherwise dest_ptcon stays put, and call_type is cleared so the next
                            // piece follows directly rather than jumping to the crossed one.
                            if (xdiff < ncp)
                                dest_ptcon += (Int32)(xdiff - 1);   // These points were drawn.
                            else
                                call_type = -1;
                        }
                    }
                    // Catches any overrun left by arc drawing before the next piece is processed.
                    if (dest_ptcon > range2)
                    {
                        return -2012;
                    }
                    // Continues from the piece that was crossed, skipping the pieces cut away
                    // between them, or else moves on by one.
                    bpr = (call_type >= 0) ? call_type : bpr + 1;    // Allow outer loop to end if we're at end.
                }
                // End LINE
            } // End SHAPE
            // dest_ptcon is the index of the last point, so the count is one more.
            status = dest_ptcon + 1;

            return status;
        }
    
        /// <summary>
        /// Reverses pts strictly between ia and ib while leaving both ends in place; for example,
        /// ia = 0 and ib = 5 swaps 1 with 4 and 2 with 3.
        /// </summary>
        static internal void ReversePoints( SgSimpleIntPoint[] pts, Int32 ia, Int32 ib)
        {
            SgSimpleIntPoint temp = new SgSimpleIntPoint();

            for (ia++, ib--; ia < ib; ia++, ib--)
            {
                temp = pts[ia];
                pts[ia] = pts[ib];
                pts[ib] = temp;
            }
        }

        /// <summary>
        /// Gives LIB_DistanceBetweenFeatures a fresh DISTINFO with new feature specs and returns
        /// its status; distance is set only when that status is 0.
        /// </summary>
        static internal System.Int32 DistanceBetweenFeatures( SgShapeRecord feat1, SgShapeRecord feat2, ref System.Double distance, System.Int32 flag)
        {
            Int32 status;
            DISTINFO dist_info = new DISTINFO();
            dist_info.pf = new SE_FEATURESPEC();
            dist_info.sf = new SE_FEATURESPEC();
            status = LIB_DistanceBetweenFeatures(feat1, feat2, ref distance, flag,ref dist_info);
            return status;
        }

        /// <summary>
        /// Returns -2002 for a missing feature or point array, -2006 for an unsupported entity, or
        /// a build error; in all these cases distance is left untouched. On success it stores the
        /// square root of the smallest squared distance and returns 0. flag becomes test_inside,
        /// which lets a feature lying inside a polygon count as distance zero.
        /// </summary>
        static internal System.Int32 LIB_DistanceBetweenFeatures( SgShapeRecord feat1, SgShapeRecord feat2, ref System.Double distance, System.Int32 flag, ref DISTINFO info)
        {
            int bret;
            Int32 status;

            // Both the records and their point arrays must exist, because every search indexes
            // feat.pt directly.
            if (feat1 == null || feat2 == null)
            {
                status = -2002;
            }
            else if (feat1.pt == null || feat2.pt == null)
            {
                status = -2002;
            }
            else
            {
                info.pf.feat = feat1;
                info.sf.feat = feat2;

                info.test_inside = flag;
                // Builds the convex structures on first use and marks them valid so later calls
                // reuse them. A build result of -2000 is reported as -2008.
                if (CNVX_IsValid(feat1) == 0)
                {
                    bret = CNVX_BuildFromFeat(feat1);
                    if (0 == bret)
                    {
                        CNVX_SetValid(feat1, 1);
                    }
                    else
                    {
                        if (-2000 == bret) bret = -2008;
                        return bret;
                    }
                }

                if (CNVX_IsValid(feat2) == 0)
                {
                    bret = CNVX_BuildFromFeat(feat2);
                    if (0 == bret)
                    {
                        CNVX_SetValid(feat2, 1);
                    }
                    else
                    {
                        if (-2000 == bret) bret = -2008;
                        return bret;
                    }
                }

                #region First shape
                // The low byte of entity, minus one, picks the handling: values 1, 3 and 7 get
                // shells built from their lines when none exist, 0 needs none, and anything else
                // is rejected.
                switch ((feat1.entity & 0xFF) - 1)
                {
                    case 1:
                    case 3:
                    case 7:
                        if (info.pf._shells == null)
                        {
                            bret = CNVX_BuildFromLine(info.pf, null);
                            if (bret != 0)
                            {
                                return bret;
                            }
                        }
                        break;
                    case 0:
                        break;
                    default:
                        return -2006;
                }
                #endregion

                #region Second Shape
                switch ((feat2.entity & 0xFF) - 1)
                {
                    case 1:
                    case 3:
                    case 7:
                        if (info.sf._shells == null)
                        {
                            bret = CNVX_BuildFromLine(info.sf, null);
                            if (bret != 0)
                            {
                                return bret;
                            }
                        }
                        break;
                    case 0:
                        break;
                    default:
                        return -2006;
                }
                #endregion

                // The sentinel is larger than any squared coordinate distance, so the first
                // measured pair always replaces it.
                info.mindist2=1.0e107;

                // The search is chosen by which features have shells: both, exactly one, or
                // neither. The last case falls back to comparing every vertex pair.
                if (info.pf._shells != null && info.sf._shells != null)
                {
                    DistShellCnvx(ref info);
                }

                else if (info.pf._shells != null || info.sf._shells != null)
                {
                    DistOneCnvx(ref info);
                }
                else
                {
                    DistStandard(ref info);
                }

                // Zero stays exactly zero, which also covers crossings and containment.
                if (info.mindist2 != 0.0)
                {
                    distance = Math.Sqrt(info.mindist2);
                }
                else distance = 0.0;
                status = 0;
            }

            return status;
        }
    
        /// <summary>
        /// Lowers info.mindist2 by descending the shell, group and path levels of both features.
        /// Any pair whose windows are at least the current best apart is pruned. Crossing paths
        /// give zero. Otherwise vertex-to-vertex and vertex-to-segment distances are measured in
        /// both directions.
        /// </summary>
        static internal void DistShellCnvx(ref DISTINFO info)
        {
            Int32 ia, ib, ishell1, ilastshell1, ishell2, ilastshell2 = 0, igroup1, ilastgroup1, igroup2, ilastgroup2, ipath1, ilastpath1, ipath2, ilastpath2, ilastA, ilastB = 0;
            Double dx, dy;
            Double mindist2, dist2;
            SgSimpleIntPoint[] ptsA, ptsB;
            ENVELOPE win = default(ENVELOPE), pwin = default(ENVELOPE);  // Ignores pi.
            ZLINE line;

            SgSimpleIntPoint endpt = new SgSimpleIntPoint();

            // Works on a local copy so the pruning tests always see the tightest bound, and writes
            // it back at the end.
            mindist2 = info.mindist2;
            ptsB = info.sf.feat.pt;
            ptsA = info.pf.feat.pt;

            line = new ZLINE();

            // Find relative positions first.
            for (ishell1 = 0, ilastshell1 = info.pf.ilastshell; (ishell1 < ilastshell1) && (mindist2 != 0.0); ++ishell1)
            {
                ref var shell1 = ref info.pf._shells[ishell1];
                // Skips a whole shell of the first feature when even the second feature's full
                // window is no closer than the current best.
                if (WINDOW_DIST(ref shell1.win, ref info.sf.feat.win) < mindist2)
                {
                    for (ishell2 = 0, ilastshell2 = info.sf.ilastshell; (ishell2 < ilastshell2) && (mindist2 != 0.0); ++ishell2)
                    {
                        ref var shell2 = ref info.sf._shells[ishell2];
                        if (WINDOW_DIST(ref shell1.win, ref shell2.win) >= mindist2) continue;

                        for (igroup1 = shell1.ifirstgroup, ilastgroup1 = shell1.ilastgroup; (igroup1 < ilastgroup1) && (mindist2 != 0.0); ++igroup1)
                        {
                            ref var group1 = ref info.pf._groups[igroup1];
                            if (WINDOW_DIST(ref group1.win, ref shell2.win) >= mindist2) continue;

                            for (igroup2 = shell2.ifirstgroup, ilastgroup2 = shell2.ilastgroup; (igroup2 < ilastgroup2) && (mindist2 != 0.0); ++igroup2)
                            {
                                ref var group2 = ref info.sf._groups[igroup2];
                                if (WINDOW_DIST(ref group1.win, ref group2.win) >= mindist2)  continue;

                                for (ipath1 = group1.ifirst, ilastpath1 = group1.ilast; (ipath1 < ilastpath1) && (mindist2 != 0.0); ++ipath1)
                                {
                                    ref var path1 = ref info.pf._paths[ipath1];
                                    // The path window uses only the path's first and last points.
                                    pwin.minx = Math.Min(ptsA[path1.ifirst].x, ptsA[path1.ilast].x);
                                    pwin.maxx = Math.Max(ptsA[path1.ifirst].x, ptsA[path1.ilast].x);
                                    pwin.miny = Math.Min(ptsA[path1.ifirst].y, ptsA[path1.ilast].y);
                                    pwin.maxy = Math.Max(ptsA[path1.ifirst].y, ptsA[path1.ilast].y);
                                    if (WINDOW_DIST(ref pwin, ref group2.win) >= mindist2) continue;

                                    for (ipath2 = group2.ifirst, ilastpath2 = group2.ilast; (ipath2 < ilastpath2) && (mindist2 != 0.0); ++ipath2)
                                    {
                                        ref var path2 = ref info.sf._paths[ipath2];
                                        win.minx = Math.Min(ptsB[path2.ifirst].x, ptsB[path2.ilast].x);
                                        win.maxx = Math.Max(ptsB[path2.ifirst].x, ptsB[path2.ilast].x);
                                        win.miny = Math.Min(ptsB[path2.ifirst].y, ptsB[path2.ilast].y);
                                        win.maxy = Math.Max(ptsB[path2.ifirst].y, ptsB[path2.ilast].y);


                                        // Windows that overlap and paths that cross mean the
                                        // features touch, which ends every loop through the
                                        // mindist2 != 0.0 test.
                                        if ((pwin.minx <= win.maxx) && (pwin.miny <= win.maxy) && (pwin.maxx >= win.minx) && (pwin.maxy >= win.miny) &&
                                           (LIB_PathPathIntersects(ref path1, ref path2, ref info) != 0))
                                        {
                                            mindist2 = 0.0;
                                            continue;
                                        }
                                        dist2 = WINDOW_DIST(ref pwin, ref win);
                                        if (dist2 < mindist2)
                                        {
                                            // First the squared distance between every vertex of
                                            // path1 and every vertex of path2.
                                            for (ilastA = path1.ilast, ia = path1.ifirst; (ia <= ilastA) && (mindist2 != 0.0); ++ia)
                                            {
                                                for (ib = path2.ifirst, ilastB = path2.ilast; (ib <= ilastB) && (mindist2 != 0.0); ++ib)
                                                {
                                                    dx = ptsA[ia].x - ptsB[ib].x;
                                                    dy = ptsA[ia].y - ptsB[ib].y;
                                                    dist2 = dx * dx + dy * dy;
                                                    if (dist2 < mindist2) mindist2 = dist2;
                                                }// for ib
                                                // Then each vertex of path1 against each segment ib
                                                // to ib + 1 of path2.
                                                for (ib = path2.ifirst; (ib < ilastB) && (mindist2 != 0.0); ++ib)
                                                {
                                                    PN_SET(ref line, ptsB, ib);
                                                    // A segment is skipped when PM_FROM_PN already gives
                                                    // at least the current best, or when DISTTOZLINE
                                                    // returns 0. Otherwise endpt holds the point on the
                                                    // segment that is measured against.
                                                    if ((PM_FROM_PN(ref line, ref ptsA[ia]) >= mindist2) || (DISTTOZLINE(ref line, ref ptsA[ia], ref endpt) == 0)) continue;
                                                    dx = ptsA[ia].x - endpt.x;
                                                    dy = ptsA[ia].y - endpt.y;
                                                    dist2 = dx * dx + dy * dy;
                                                    if (dist2 < mindist2) mindist2 = dist2;
                                                } // for ib
                                            }//for ia

                                            // Repeats the vertex-to-segment step with the roles
                                            // swapped, so the vertices of path2 are measured
                                            // against the segments of path1.
                                            for (ib = path2.ifirst; (ib <= ilastB) && (mindist2 != 0.0); ++ib)
                                            {
                                                for (ia = path1.ifirst; (ia < ilastA) && (mindist2 != 0.0); ++ia)
                                                {
                                                    PN_SET(ref line, ptsA, ia);
                                                    if ((PM_FROM_PN(ref line, ref ptsB[ib]) >= mindist2) || (DISTTOZLINE(ref line, ref ptsB[ib], ref endpt) == 0)) continue;
                                                    dx = ptsB[ib].x - endpt.x;
                                                    dy = ptsB[ib].y - endpt.y;
                                                    dist2 = dx * dx + dy * dy;
                                                    if (dist2 < mindist2) mindist2 = dist2;
                                                }
                                            } // for ib
                                        }//if dist2
                                    }// for ipath2
                                }// for ipath1
                            }// for igroup2
                        }// for igroup1
                    }// for ishell2
                }// if win_dist
            }// for ishell1

            // Containment check: when a feature whose entity has the bit with value 8 holds the
            // other without touching it, no boundary distance is zero, so a point-in-polygon test
            // decides.
            if (info.test_inside != 0)
            {
                if ((mindist2 != 0.0) && ((info.pf.feat.entity & 8) != 0))
                {
                    // The shell loop's upper bound is the ilastshell2 value left by the search
                    // above.
                    for (ishell2 = info.sf.ifirstshell; (ishell2 < ilastshell2) && (mindist2 != 0.0); ++ishell2)
                    {
                        ref var shell = ref info.sf._shells[ishell2];
                        // Only a shell whose window lies strictly inside the other feature's
                        // window is tested, and only its first vertex is checked.
                        if ((shell.win.minx > info.pf.feat.win.minx) && (shell.win.miny > info.pf.feat.win.miny) && (shell.win.maxx < info.pf.feat.win.maxx) && (shell.win.maxy < info.pf.feat.win.maxy))
                        {
                            if (PTINPOLY(ref ptsB[shell.ifirst], info.pf) != 0) mindist2 = 0.0;
                        }
                    }
                }

                // The same containment test with the features swapped.
                if ((mindist2 != 0.0) && ((info.sf.feat.entity & 8) != 0))
                {
                    for (ishell1 = info.pf.ifirstshell; (ishell1 < ilastshell1) && (mindist2 != 0.0); ++ishell1)
                    {
                        ref var shell = ref info.pf._shells[ishell1];
                        if ((shell.win.minx > info.sf.feat.win.minx) && (shell.win.miny > info.sf.feat.win.miny) && (shell.win.maxx < info.sf.feat.win.maxx) && (shell.win.maxy < info.sf.feat.win.maxy))
                        {
                            if (PTINPOLY(ref ptsA[shell.ifirst], info.sf) != 0) mindist2 = 0.0;
                        }
                    }
                }
            }
            info.mindist2 = mindist2;
            return;
        }
    
        /// <summary>
        /// Returns 1 when any segment of p1 crosses any segment of p2, sweeping both paths along
        /// one coordinate. Each side skips ahead so only segments whose coordinate ranges overlap
        /// are tested. Two single-point paths, those with quad above 3, are compared for equal
        /// coordinates instead.
        /// </summary>
        static internal Int32 LIB_PathPathIntersects( ref SE_PATH p1, ref SE_PATH p2, ref DISTINFO info)
        {
            Int32 index1, lastpt1, index2, lastpt2;
            // Steps through the adapter two slots at a time, from one point to the next; it
            // becomes -2 when a path is walked backwards.
            Int32 io1 = 2, io2 = 2;     // Usually these increment by 2.
            Int32 lastpt;
            Int32 lastpos, lastposA, lastposB;               // Position of odd to use.
            SgSimpleIntPoint[] ptsA, ptsB;
            SgCoordinateArrayAdapter coordsA, coordsB;
            ZLINE line1, line2;

            ptsA = info.pf.feat.pt;
            ptsB = info.sf.feat.pt;

            if ((p1.quad > 3) && (p2.quad > 3))
            {          // A point.
                return ((ptsA[p1.ifirst].x == ptsB[p2.ifirst].x) && (ptsA[p1.ifirst].y == ptsB[p2.ifirst].y)) ? 1 : 0;
            }

            // Adapter positions are twice the point index, plus lastpos.
            index1 = p1.ifirst << 1;
            lastpt1 = p1.ilast << 1;
            index2 = p2.ifirst << 1;
            lastpt2 = p2.ilast << 1;

            coordsA = new SgCoordinateArrayAdapter(ptsA);
            coordsB = new SgCoordinateArrayAdapter(ptsB);

            // The sweep coordinate comes from the parity of quad, taken from a path that is not a
            // single point.
            lastpos = (p1.quad >= 4) ? (p2.quad % 2) : (p1.quad % 2);
            if (lastpos != 0)
            {
                index1++;
                lastpt1++;
                index2++;
                lastpt2++;
            }

            lastposB = lastpos;
            lastposA = lastposB;
            // If path A's sweep coordinate decreases from first to last, its ends are swapped so
            // it is walked toward increasing values.
            if (coordsA.op_Subscript(index1) > coordsA.op_Subscript(lastpt1))
            {
                lastpt = lastpt1;
                lastpt1 = index1;
                index1 = lastpt;
                io1 = -2;
                // Adding 2 keeps the segment index right when stepping backwards. Position 2k +
                // lastpos then maps through (index - lastposA) >> 1 to k - 1, the segment from
                // point k - 1 to point k.
                lastposA += 2;
            }

            if (coordsB.op_Subscript(index2) > coordsB.op_Subscript(lastpt2))
            {
                lastpt = lastpt2;
                lastpt2 = index2;
                index2 = lastpt;
                io2 = -2;
                lastposB += 2;
            }

            // Advances whichever path starts lower until its next coordinate reaches the other
            // path's start, so both sweeps begin in overlapping ranges.
            if (coordsA.op_Subscript(index1) < coordsB.op_Subscript(index2))
            {
                while ((index1 != lastpt1) && (coordsA.op_Subscript(index1 + io1) < coordsB.op_Subscript(index2))) index1 += io1;
            }
            else if (coordsB.op_Subscript(index2) < coordsA.op_Subscript(index1))
            {
                while ((index2 != lastpt2) && (coordsB.op_Subscript(index2 + io2) < coordsA.op_Subscript(index1))) index2 += io2;
            }

            line1 = new ZLINE();
            line2 = new ZLINE();

            for (;;)
            {
                // Stops when either path has no segment left, or when one path's current
                // coordinate is already past the other's end.
                if ((index1 == lastpt1) || (index2 == lastpt2) || (coordsA.op_Subscript(index1) > coordsB.op_Subscript(lastpt2)) || (coordsB.op_Subscript(index2) > coordsA.op_Subscript(lastpt1))) break;

                // Converts each sweep position into the index of the segment's lower point for
                // PN_SET.
                PN_SET(ref line1, ptsA, (index1 - lastposA) >> 1);
                PN_SET(ref line2, ptsB, (index2 - lastposB) >> 1);

                if (ZLINE_ZLINE_XSECTN(ref line1, ref line2) != 0)
                {
                    return 1;
                }
                // Advances the path whose segment ends first. On a tie path 2 moves on, unless
                // that would take it to its last position, in which case path 1 moves.
                if (coordsA.op_Subscript(index1 + io1) == coordsB.op_Subscript(index2 + io2))
                {
                    if (index2 + io2 == lastpt2) index1 += io1;
                    else index2 += io2;
                }
                else if (coordsA.op_Subscript(index1 + io1) < coordsB.op_Subscript(index2 + io2)) index1 += io1;
                else index2 += io2;
            } // for ever

            return 0;
        }

        /// <summary>
        /// Handles the case where only one feature has shells. pfeat is that feature, and sfeat is
        /// the other, whose vertices are used as a flat list. Each path of pfeat that survives
        /// window pruning is measured against every sfeat vertex, as vertex pairs and then as
        /// vertex-to-segment distances.
        /// </summary>
        static internal void DistOneCnvx( ref DISTINFO info)
        {
            Int32 i, j, last, ishell, ilastshell, igroup, ilastgroup, ipath, ilastpath, npts = 0;
            Double dx, dy;
            Double mindist2, dist2;
            SgSimpleIntPoint[] ptsA, ptsB;
            SE_FEATURESPEC pfeat;
            SgShapeRecord sfeat;
            ENVELOPE win, pwin = default(ENVELOPE);
            ZLINE line;

            SgSimpleIntPoint endpt = new SgSimpleIntPoint();

            mindist2 = info.mindist2;

            // Recast to make sure pointers all play together.
            if (info.pf._shells != null)
            {
                // Whichever side owns the shells becomes pfeat, so the search below does not
                // depend on argument order.
                pfeat = info.pf;
                sfeat = info.sf.feat;
            }
            else
            {
                pfeat = info.sf;
                sfeat = info.pf.feat;
            }

            ptsA = pfeat.feat.pt;
            ptsB = sfeat.pt;

            line = new ZLINE();

            // Shells and groups are pruned against sfeat's whole window, since sfeat has no
            // structure of its own to descend.
            for (ishell = pfeat.ifirstshell, ilastshell = pfeat.ilastshell; (ishell < ilastshell) && (mindist2 != 0.0); ++ishell)
            {
                ref var shell = ref pfeat._shells[ishell];
                if (WINDOW_DIST(ref shell.win, ref sfeat.win) < mindist2)
                {
                    for (igroup = shell.ifirstgroup, ilastgroup = shell.ilastgroup; (igroup < ilastgroup) && (mindist2 != 0.0); ++igroup)
                    {
                        ref var group = ref pfeat._groups[igroup];
                        if (WINDOW_DIST(ref group.win, ref sfeat.win) >= mindist2) continue;

                        for (ipath = group.ifirst, ilastpath = group.ilast; (ipath < ilastpath) && (mindist2 != 0.0); ++ipath)
                        {
                            ref var path = ref pfeat._paths[ipath];
                            pwin.minx = Math.Min(ptsA[path.ifirst].x, ptsA[path.ilast].x);
                            pwin.maxx = Math.Max(ptsA[path.ifirst].x, ptsA[path.ilast].x);
                            pwin.miny = Math.Min(ptsA[path.ifirst].y, ptsA[path.ilast].y);
                            pwin.maxy = Math.Max(ptsA[path.ifirst].y, ptsA[path.ilast].y);
                            if (WINDOW_DIST(ref pwin, ref sfeat.win) >= mindist2)   continue;

                            // npts is set here from sfeat.numofpts and is then reused by the
                            // segment loop and the containment test.
                            for (last = path.ilast, i = path.ifirst; (i <= last) && (mindist2 != 0.0); ++i)
                            {
                                for (j = 0, npts = sfeat.numofpts; (j < npts) && (mindist2 != 0.0); ++j)
                                {
                                    dx = ptsA[i].x - ptsB[j].x; dy = ptsA[i].y - ptsB[j].y;
                                    dist2 = dx * dx + dy * dy;
                                    if (dist2 < mindist2) mindist2 = dist2;
                                }
                            }

                            // Each sfeat vertex against each segment of the path, filtered the
                            // same way as in DistShellCnvx.
                            for (j = 0; (j < npts) && (mindist2 != 0.0); ++j)
                            {
                                for (i = path.ifirst; (i < last) && (mindist2 != 0.0); ++i)
                                {
                                    PN_SET(ref line, ptsA, i);
                                    if ((PM_FROM_PN(ref line, ref ptsB[j]) >= mindist2) || (DISTTOZLINE(ref line, ref ptsB[j], ref endpt) == 0)) continue;
                                    dx = ptsB[j].x - endpt.x;
                                    dy = ptsB[j].y - endpt.y;
                                    dist2 = dx * dx + dy * dy;
                                    if (dist2 < mindist2) mindist2 = dist2;
                                }
                            }
                        }
                    }
                }
            }

            win = pfeat.feat.win;
            // Containment check, made only when pfeat's entity has the bit with value 8 and the
            // two feature windows touch or overlap.
            if ((info.test_inside != 0) && (mindist2 != 0.0) && ((pfeat.feat.entity & 8) != 0) && (WINDOW_DIST(ref sfeat.win, ref win) == 0.0))
            {
                for (j = 0; (j < npts) && (mindist2 != 0.0); ++j)
                {
                    // Points on or outside pfeat's window cannot be strictly inside, so the
                    // point-in-polygon test is skipped for them.
                    if ((ptsB[j].x <= win.minx) || (ptsB[j].x >= win.maxx) || (ptsB[j].y <= win.miny) || (ptsB[j].y >= win.maxy)) continue;
                    if (PTINPOLY(ref ptsB[j], pfeat) != 0) mindist2 = 0.0;
                }
            }

            info.mindist2 = mindist2;
            return;
        }// static void DistOneCnvx(info)

        /// <summary>
        /// Brute-force search over every vertex pair of the two features, taking time proportional
        /// to the product of their point counts. Segments are not considered, and it stops early at
        /// zero.
        /// </summary>
        static internal void DistStandard( ref DISTINFO info)
        {
            Double mindist2 = info.mindist2;
            Int32 i, j;
            Double dist2, dx, dy;
            Int32 sfNp, pfNp;

            {
                for (i = 0, pfNp = info.pf.feat.numofpts; (i < pfNp) && (mindist2 != 0.0); i++)
                {
                    for (j = 0, sfNp = info.sf.feat.numofpts; (j < sfNp) && (mindist2 != 0.0); j++)
                    {
                        dx = info.pf.feat.pt[i].x - info.sf.feat.pt[j].x;
                        dy = info.pf.feat.pt[i].y - info.sf.feat.pt[j].y;
                        dist2 = dx * dx + dy * dy;
                        if (dist2 < mindist2) mindist2 = dist2;
                    }
                }
            }
            info.mindist2 = mindist2;
            return;
        }

        /// <summary>
        /// Squared gap between two boxes, counting only positive separations, so overlapping or
        /// touching boxes give 0. For example, x ranges [0,10] and [13,20] with y ranges [0,10] and
        /// [14,20] give dx = 3 and dy = 4, so 25 is returned.
        /// </summary>
        static internal Double WINDOW_DIST( ref ENVELOPE w1, ref ENVELOPE w2)
        {
            Int64 t;
            Int64 dx = 0, dy = 0;
            Double dist2;
            t = (w1.minx - w2.maxx);
            if (t > dx) dx = t;
            t = (w1.miny - w2.maxy);
            if (t > dy) dy = t;
            t = (w2.minx - w1.maxx);
            if (t > dx) dx = t;
            t = (w2.miny - w1.maxy);
            if (t > dy) dy = t;
            // The gaps are squared as Double after being taken in Int64, so large coordinate
            // differences do not overflow the product.
            dist2 = (Double)dx * (Double)dx + (Double)dy * (Double)dy;
            return dist2;
        }

    }// End Module
}
