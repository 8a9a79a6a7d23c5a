/*
 * Answers geometric questions about integer-coordinate shapes: point-in-shell tests, segment
 * intersection and projection, lengths, signed areas, monotone-path counts, arc envelopes and a
 * circle direction table. A shape's point array is cut into parts by a point with x == -1 and y ==
 * 0. Each part's last point sits just before that marker, and the next part starts two slots
 * later. When the entity's low byte is 8, a part is further split into rings whose closing point
 * repeats the ring's first point. ShapeLength, ShapeArea and FillFeatureSpecCounts all walk parts
 * this way, and FillFeatureSpecCounts uses CountMonotonePaths to count the paths in each piece.
 */
using System;

internal partial class Module
{ 

    /// <summary>
    /// Returns 1 if pp is inside the shell and 0 if not, using the even-odd rule with a ray cast
    /// toward smaller x. The ray runs along pp's horizontal line, and each crossing flips inside. A
    /// segment counts only if pp.y falls in its half-open range [min y, max y), so horizontal
    /// segments never count and a shared vertex is counted once. Groups run from S.ifirstgroup up
    /// to, but not including, S.ilastgroup, and paths and points are indexed the same half-open
    /// way.
    /// </summary>
    internal static int PointInShellSpec(ref SolriRo.SgSimpleIntPoint pp, ref SolriRo.SE_SHELL S, SolriRo.SE_FEATURESPEC fs, SolriRo.SgSimpleIntPoint[] pt)
	{
	  	int i;
		int inside=0; //0 = outside, 1 = inside
		int j;
        int ipt1, ipt2, iend_pts;
		SolriRo.SgSimpleIntLine line = new SolriRo.SgSimpleIntLine();
		SolriRo.SgSimpleIntLine vct = new SolriRo.SgSimpleIntLine();
		double mag;

       
		for(i=S.ifirstgroup; i<S.ilastgroup; i++) {
			ref SolriRo.SE_GROUP g = ref fs._groups[i];
			// Only the group's left bound is checked on x: if pp lies left of the whole group,
			// every segment is to its right and the leftward ray cannot meet any of them.
			if(pp.y < g.win.maxy && pp.y >= g.win.miny && pp.x >= g.win.minx) {
				for(j=g.ifirst; j<g.ilast; j++) {
                    ipt1 = fs._paths[j].ifirst;
					ipt2 = fs._paths[j].ilast;
                    //if not in the pp.y window, test next line
                    if ((pp.y >= System.Math.Max(pt[ipt1].y, pt[ipt2].y)) ||
                        (pp.y < System.Math.Min(pt[ipt1].y, pt[ipt2].y)) ||
                        (pp.x < System.Math.Min(pt[ipt1].x, pt[ipt2].x)))
                        continue;
                    // A path lying wholly left of pp, and straddling its y, is taken as one
                    // crossing without visiting its segments; this relies on the path meeting pp's
                    // horizontal line at most once.
                    if (pp.x >= System.Math.Max(pt[ipt1].x, pt[ipt2].x))
                    {
                        inside = 1 - inside;
                        continue;
                    }
                    // Otherwise pp is inside the path's box, so each segment from ipt1 to ipt2 is
                    // tested with the same box rules before the exact side test.
                    for (iend_pts = ipt1; iend_pts < ipt2; iend_pts++) {
						line.p1 = pt[iend_pts];
						line.p2 = pt[iend_pts+1];
                        if ((pp.y >= System.Math.Max(line.p1.y, line.p2.y)) ||
                            (pp.y < System.Math.Min(line.p1.y, line.p2.y)) ||
                            (pp.x < System.Math.Min(line.p1.x, line.p2.x)))
                            continue;
                        if (pp.x >= System.Math.Max(line.p1.x, line.p2.x))
                        {
                            inside = 1 - inside;
                            continue;
                        }
                        // vct is oriented so that p1 is the upper end, which makes the sign of mag
                        // depend only on which side pp lies, not on the segment's stored
                        // direction.
                        if (line.p1.y != line.p2.y)
                        {
                            if (line.p1.y > line.p2.y)
                                vct = line;
                            else
                            {
                                vct.p1 = line.p2;
                                vct.p2 = line.p1;
                            }

                            // Cross product of (pp - lower) and (upper - lower); it is positive
                            // when pp is right of the upward edge. Example: edge (0,0)-(10,10) and
                            // pp (6,5) give mag = 6*10 - 5*10 = 10, so the edge lies left of pp
                            // and counts.
                            mag = (double)(pp.x - vct.p2.x) * (double)(vct.p1.y - vct.p2.y) - (double)(pp.y - vct.p2.y) * (double)(vct.p1.x - vct.p2.x);
                            // mag == 0 means pp lies on the edge, and it is counted as a crossing.
                            if (mag >= 0)
                            {
                                inside = 1 - inside;
                                continue;
                            }
                        }
					}

				}
			}
		}

		return(inside);
	}

    /// <summary>
    /// Reverses a ring's direction in place by swapping points strictly between ifirst and ilast;
    /// the shared first/closing points stay put. With ifirst 0 and ilast 4, only points 1 and 3
    /// swap and point 2 stays.
    /// </summary>
    internal static void ReverseRingInterior(SolriRo.SgSimpleIntPoint[] pts, ref SolriRo.SE_SHELL ss)
    {
        int i,j;
        SolriRo.SgSimpleIntPoint tmp_pt;
        tmp_pt = new SolriRo.SgSimpleIntPoint();

        for(i=(ss.ifirst+1), j=ss.ilast-1; i < j; ++i, --j) {
            tmp_pt = pts[i];
            pts[i] = pts[j];
            pts[j]=tmp_pt;
        }
        return;
    }
    /// <summary>
    /// Returns the number of points written into ip: 0 when either segment has zero length or they
    /// do not meet, 1 when dx reports 1 (ip[0] is passed to it by reference), or up to 2 endpoints
    /// that lie on the other segment when they overlap. ip must hold at least two points.
    /// </summary>
    internal static int IntersectSegments(ref SolriRo.SgSimpleIntLine line1, ref SolriRo.SgSimpleIntLine line2, SolriRo.SgSimpleIntPoint[] ip)
    {
        int iend_pols, num_pts;
        SolriRo.SgSimpleIntLine pol1, pol2;
        pol1 = new SolriRo.SgSimpleIntLine();
        pol2 = new SolriRo.SgSimpleIntLine();

        pol1 = line1;
        pol2 = line2;
        if ((pol1.p1.x == pol1.p2.x && pol1.p1.y == pol1.p2.y) || 
            (pol2.p1.x == pol2.p2.x && pol2.p1.y == pol2.p2.y))
            return (0);


        /* if find the points on each line */
        if (dx(ref line1, ref line2, ref ip[0]) == 1)
            return (1);	/* segments intersect */

        // Each case tests one endpoint of one segment against the other segment, and the loop
        // stops once two points are found.
        num_pts=0;
        for (iend_pols = 0; iend_pols < 4 && num_pts < 2; iend_pols++)
        {
            switch (iend_pols)
            {
                case 0:	/* first end of pol1 */
                    if (PointOnSegment(ref pol1, ref pol2.p1) != 0)
                        ip[num_pts++] = pol2.p1;
                    break;
                case 1:	/* second end of pol1 */
                    if (PointOnSegment(ref pol1, ref pol2.p2) != 0)
                        ip[num_pts++] = pol2.p2;
                    break;
                // Endpoints of pol1 are skipped when they equal ip[0], so a shared endpoint
                // already taken from pol2 is not recorded twice.
                case 2:	/* first end of pol2 */
                    if (PointOnSegment(ref pol2, ref pol1.p1) != 0 &&
                        (num_pts == 0 || ip[0].x != pol1.p1.x || ip[0].y != pol1.p1.y))
                        ip[num_pts++] = pol1.p1;
                    break;
                case 3:	/* second end of pol2 */
                    if (PointOnSegment(ref pol2, ref pol1.p2) != 0 &&
                        (num_pts == 0 || ip[0].x != pol1.p2.x || ip[0].y != pol1.p2.y))
                        ip[num_pts++] = pol1.p2;
                    break;
            }/*end switch*/
        }
        return (num_pts);
    }
    /// <summary>
    /// Sums the 3D Euclidean lengths of the segments from point ipt through ilast_pt inclusive,
    /// using zpt for heights; zero-length segments add nothing.
    /// </summary>
    internal static double Length3D(SolriRo.SgShapeRecord feat, int ipt, int ilast_pt)
    {
        double leng = 0;
        double x;
        double y;
        double z;
 

        while(ipt < ilast_pt) {
            x = feat.pt[ipt+1].x - feat.pt[ipt].x;
            y = feat.pt[ipt+1].y - feat.pt[ipt].y;
            z = feat.zpt[ipt+1] - feat.zpt[ipt];
            x = (x*x)+(y*y)+(z*z);
            if(x == 0) {
                ++ipt;
                continue;
            }
            leng += System.Math.Sqrt(x);
            ++ipt;
        }
        return(leng);
    }

    /// <summary>
    /// Sums 2D segment lengths from ipt through ilast_pt inclusive. Axis-parallel segments use the
    /// signed coordinate change directly, so no square root is needed.
    /// </summary>
    internal static double Length2D(SolriRo.SgSimpleIntPoint[] pt, int ipt, int ilast_pt)
    {
        double x, y, TotLength=0, Length;

        while(ipt < ilast_pt) {
            x=pt[ipt+1].x-pt[ipt].x;
            y=pt[ipt+1].y-pt[ipt].y;
            if(x == 0)
                Length = y;
            else {
                if(y == 0)
                Length = x;
                else
                    Length = System.Math.Sqrt((double)(x*x+y*y));
            }
            // The shortcut can yield a negative length, for example (0,0) to (0,-3) gives -3;
            // subtracting it adds 3.
            if(Length < 0)
                TotLength -= Length;
            else
                TotLength += Length;
            ipt++;
        }
    return TotLength;
    }

    /// <summary>
    /// Total length of a shape: parametric shapes defer to fo. Otherwise it adds up each part, part
    /// by part, for entity low bytes 2 and 4, and ring by ring for 8. Other entity values add
    /// nothing, and an unclosed ring makes the whole result 0.
    /// </summary>
    internal static double ShapeLength(SolriRo.SgShapeRecord f)
    {
        int i, j, ipt;
        SolriRo.SgSimpleIntPoint[] pt;
        int npt;
        double len = 0;
        int err;
        int fShell, fSplit;
        int iPosition = 0;
        int iRefCount = 0;
        SolriRo.PointReference[] pPRef = null;
        SolriRo.PointReference pRef = new SolriRo.PointReference();
        SolriRo.PointReference pRefEnd = new SolriRo.PointReference();

        if (ShapeIsParametric(f) != 0)
            return fo(f);

        fShell = 0;
        pt = f.pt;
        npt = f.numofpts - 1;
        if ((f.entity & 0xFF) == 8)
            fShell = 1;

        i = 0;
        ipt = i;
        // Finds the end of the current part by scanning for the separator point; if one is found,
        // ipt steps back so it indexes the part's last real point.
        while (ipt < npt)
        {
            fSplit = 0;
            ipt = i + 1;
            while (ipt < npt && (pt[ipt].x != -1 || pt[ipt].y != 0))
                ipt++;
            if (ipt < npt)
                ipt--;
            // Large ring parts are indexed through ml; if that fails, the reference count is
            // cleared and ring ends are found by point matching instead.
            if (fShell != 0 && ipt + 1 > 1000)
            {
                err = ml(f, i, ipt, ref pPRef, ref iRefCount);
                if (err != 0)
                    iRefCount = 0;
                else
                    fSplit = 1;
            }
            switch (f.entity & 0xFF)
            {
                case 2:
                case 4:
                    len += Length2D(pt, i, ipt);
                    break;
                case 8:
                    // Each pass measures one ring from i to its closing point j, then starts the
                    // next ring just after j.
                    for (; i < ipt; i = j + 1)
                    {
                        j = ipt;
                        if (fSplit != 0)
                        {
                            pRef.Point = pt[i];
                            pRef.PointPosition = iPosition;
                            // mn is given the ring's first point and its running position; on
                            // success the returned position is taken as the closing index, and on
                            // failure this part falls back to point matching.
                            err = mn(f, ref pRef, pPRef, iRefCount, ref pRefEnd);
                            if (err == 0)
                                j = pRefEnd.PointPosition;
                            else
                                fSplit = 0;
                        }
                        if (fSplit == 0)
                        {
                            // With status bit 0x0080 the ring closes at the first later repeat of
                            // its start point; otherwise it closes at the last repeat, found by
                            // scanning back from the part end.
                            if ((f.status_mask & 0x0080) != 0)
                            {
                                for (j = i + 1; j <= ipt; j++)
                                {
                                    if (pt[i].x == pt[j].x && pt[i].y == pt[j].y)
                                        break;
                                }
                            }
                            else
                            {
                                j = ipt;
                                while (pt[i].x != pt[j].x || pt[i].y != pt[j].y)
                                    j--;
                            }
                            while (j <= ipt && (pt[i].x != pt[j].x || pt[i].y != pt[j].y))
                                j--;
                        }
                        // i == j means the only match was the start point itself (possible in the
                        // backward scan), and j > ipt means the forward scan found no repeat; both
                        // give 0 for the whole shape.
                        if (i == j || j > ipt)
                            return 0;
                        len += Length2D(pt, i, j);
                        // iPosition counts every point passed, rings and separators alike (the
                        // increment after the loop), so it stays aligned with the positions used
                        // by mn.
                        iPosition += j - i + 1;
                    }
                    iPosition++;
                    break;
            }
            // Skips the separator point to reach the next part's first point.
            i = ipt + 2;
        }

        return len;
    }
    /// <summary>
    /// Signed area of a closed ring whose closing point ilastpt repeats ifirstpt. Coordinates are
    /// taken relative to the first point, and each term is x_i * (y_next - y_prev).
    /// Counterclockwise rings are positive: the square (0,0),(2,0),(2,2),(0,2),(0,0) gives terms 4,
    /// 4, 0 and a final 0, so 8/2 = 4.
    /// </summary>
    internal static double RingSignedArea(SolriRo.SgSimpleIntPoint[] pt, int ifirstpt, int ilastpt)
    {
        int i;
        double Length = 0;

        i = ifirstpt+1;
        for(; i < ilastpt; i++)
            Length += (double)(pt[i+1].y-pt[ifirstpt].y-(pt[i-1].y-pt[ifirstpt].y)) *
                    (double)(pt[i].x-pt[ifirstpt].x);
        // Wrap-around term for the closing point, using the ring's second point as its successor.
        Length += (double)(pt[ifirstpt+1].y-pt[ifirstpt].y-(pt[i-1].y-pt[ifirstpt].y)) *
                (double)(pt[i].x-pt[ifirstpt].x);

        return (Length/2);
    }
    /// <summary>
    /// Parametric shapes return fn's value. Otherwise it sums the signed areas of all rings in all
    /// parts, so rings of opposite direction cancel each other's area.
    /// </summary>
    internal static double ShapeArea(SolriRo.SgShapeRecord f)
    {
        int i, j, k, n;
        double len, qlen;

        len = 0;
        if (ShapeIsParametric(f) != 0)
        {
            qlen = fn(f);
        }
        else
        {
            j = 0;
            n = f.numofpts - 1;
            i = j;
            while(i < n)
            {
                i = j + 1;
                while(i < n && ((f.pt[i].x != -1) || (f.pt[i].y != 0)))
                    i++;
                if(i < n)
                    i--;

                while(j < i)
                {
                    k = i;
                    // With low byte 8, the ring closes at the last point matching its start,
                    // searching back from the part end; for other entities the whole part is used
                    // as one ring.
                    if((f.entity & 0xFF) == 8)
                    {
                        while ((f.pt[j].x != f.pt[k].x) || (f.pt[j].y != f.pt[k].y))
                            k -= 1;
                        // A ring whose start has no later repeat ends the scan of this part.
                        if (j == k)
                            break;
                    }
                    len += RingSignedArea(f.pt, j, k);

                    j = k + 1;
                 }
                 j = i + 2;
             }
             qlen = len;
        }
        return qlen;
    }


    /// <summary>
    /// Counts runs of consecutive segments between ifirst_pt and the last of npoints points. Within
    /// each run, x and y each move one way only; zero-length steps are grouped by the direction of
    /// z when zed is given. Fewer than two points give 0. Example: (0,0),(1,1),(2,3),(1,4) gives a
    /// run of two up-right segments, then one up-left segment, so 2.
    /// </summary>
    internal static int CountMonotonePaths(SolriRo.SgSimpleIntPoint[] pt, long[] zed, int ifirst_pt, int npoints)
    {
        int i, j;
        long dx, dy, dz;
        int path_total=0;
        int iDir;

        i = ifirst_pt;
        j = ifirst_pt + npoints - 1;
        while(i < j)
        {
            dx = pt[i+1].x - pt[i].x;
            dy = pt[i+1].y - pt[i].y;
            if(zed != null)
                dz = zed[i+1] - zed[i];
            else
                dz = 0;
            // i now indexes the end of the classified segment, and the inner loops extend the run
            // from there.
            i++;
            // Every nonzero step falls in exactly one class. Class 0 has x rising and y not
            // falling, 1 has x not rising and y rising, 2 has x falling and y not rising, and 3
            // has x not falling and y falling.
            if (dx != 0)
            {
                if(dx > 0)
                {
                    if(dy >= 0)
                        iDir = 0;
                    else
                        iDir = 3;
                }
                else
                {
                    if(dy <= 0)
                        iDir = 2;
                    else
                        iDir = 1;
                }
            }
            else
            {
                if(dy != 0)
                {
                    if(dy > 0)
                        iDir = 1;
                    else
                        iDir = 3;
                }
                else
                {
                    // A step with no 2D movement is class 5 when z does not fall, or when zed is
                    // null since dz is then 0; it is class 4 only when z falls.
                    if(dz >= 0)
                        iDir = 5;
                    else
                        iDir = 4;
                }
            }

            switch(iDir)
            {
            case 0:
                while (i<j)
                {
                    if( (pt[i+1].x > pt[i].x) &&
                        (pt[i+1].y >= pt[i].y) )
                    {
                        i++;
                    }
                    else
                    {
                        break;
                    }
                }
                break;
            case 1:
                while (i < j)
                {
                 if( (pt[i+1].x <= pt[i].x) &&
                     (pt[i+1].y > pt[i].y) )
                 {
                     i++;
                 }
                  else
                  {
                      break;
                  }
                  }
                  break;
            case 2:
                while (i < j)
                {
                    if( (pt[i+1].x < pt[i].x) &&
                         (pt[i+1].y <= pt[i].y))
                    {
                        i++;
                    }
                    else
                    {
                        break;
                    }
                }
                break;
            case 3:
                while (i < j)
                {
                    if( (pt[i+1].x >= pt[i].x) &&
                        (pt[i+1].y < pt[i].y) )
                    {
                        i++;
                    }
                    else
                    {
                        break;
                    }
                }
                break;
            // Class 4 occurs only when dz < 0, which needs zed to be non-null, so reading zed here
            // is reached only with heights present.
            case 4:
                while (i < j)
                {
                    if( (pt[i+1].x == pt[i].x) &&
                        (pt[i+1].y == pt[i].y) &&
                        zed[i+1] < zed[i])
                    {
                        i++;
                    }
                    else
                    {
                        break;
                    }
                }
                break;
            case 5:
                while (i < j)
                {
                    if( (pt[i+1].x == pt[i].x) &&
                        (pt[i+1].y == pt[i].y) &&
                        (zed == null || zed[i+1] >= zed[i]))
                    {
                        i++;
                    }
                    else
                    {
                        break;
                    }
                }
                break;

            }
            // Each pass through the outer loop ends exactly one run.
            path_total++;
        }
        return(path_total);
    }
    /// <summary>
    /// Fills spec with the number of parts (pieces), rings (shells, low byte 8 only) and monotone
    /// paths, walking parts and rings the same way as ShapeLength. Returns 0 on success. It returns
    /// -2000 when a ring does not close. It returns -2004 when status bit 0x0080 is set and mn
    /// reports a ring ending right after its start. spec's counts are reset first, so a failed call
    /// leaves partial counts.
    /// </summary>
    internal static int FillFeatureSpecCounts(SolriRo.SgShapeRecord feat, ref SolriRo.SE_FSPEC spec)
    {
        int i, ipt, outer;
        SolriRo.SgSimpleIntPoint[] pt;
        int npt, err;
        int fShell = 0, fSplit;
        int iPosition = 0;
        int iRefCount = 0;
        SolriRo.PointReference[] pPRef = null;
        SolriRo.PointReference pRef = new SolriRo.PointReference();
        SolriRo.PointReference pRefEnd = new SolriRo.PointReference();

        pt = feat.pt;
        outer = 0;
        npt = feat.numofpts - 1;
        spec.paths = 0;
        spec.shells = 0;
        spec.pieces = 0;
        if ((feat.entity & 0xFF) == 8)
            fShell = 1;

        while (outer < npt)
        {
            fSplit = 0;
            ipt = outer + 1;
            while (ipt < npt && (pt[ipt].x != -1 || pt[ipt].y != 0))
                ipt++;
            if (ipt < npt)
                ipt--;
            spec.pieces = spec.pieces + 1;
            // The threshold here counts the points of this part, from outer through ipt.
            if ((ipt - outer + 1) > 1000 && fShell != 0)
            {
                err = ml(feat, outer, ipt, ref pPRef, ref iRefCount);
                if (err != 0)
                    iRefCount = 0;
                else
                    fSplit = 1;
            }
            for (; outer < ipt; outer = i)
            {
                i = ipt;
                if ((feat.entity & 0xFF) == 8)
                {
                    if (fSplit != 0)
                    {
                        pRef.Point = pt[outer];
                        pRef.PointPosition = iPosition;
                        err = mn(feat, ref pRef, pPRef, iRefCount, ref pRefEnd);
                        if (err == 0)
                        {
                            // With bit 0x0080 set, an end position one past the start position is
                            // rejected rather than measured.
                            if ((feat.status_mask & 0x0080) != 0 && pRefEnd.PointPosition - 1 == iPosition)
                                return -2004;
                            i = pRefEnd.PointPosition;
                        }
                        else
                            fSplit = 0;
                    }
                    if (fSplit == 0)
                    {
                        if ((feat.status_mask & 0x0080) != 0)
                        {
                            for (i = outer + 1; i <= ipt; i++)
                            {
                                if (pt[outer].x == pt[i].x && pt[outer].y == pt[i].y)
                                    break;
                            }
                        }
                        else
                        {
                            i = ipt;
                            while (pt[outer].x != pt[i].x || pt[outer].y != pt[i].y)
                                i--;
                        }
                    }

                    // outer == i means the start point had no other match, and i > ipt means the
                    // forward scan found no repeat.
                    if (outer == i || i > ipt)
                        return -2000;

                    spec.shells = spec.shells + 1;
                    iPosition += i - outer + 1;
                }
                // The ring end is inclusive, so the count passed to CountMonotonePaths covers it; the next ring
                // starts on that closing point's successor.
                i++;
                spec.paths = spec.paths + CountMonotonePaths(pt, feat.zpt, outer, i - outer);
            }
            // Accounts for the separator point, keeping iPosition in step with mn's positions
            // across parts.
            iPosition++;
            outer = ipt + 2;
        }

        return 0;
    }
    /// <summary>
    /// Writes into propoint the perpendicular foot of pt on the infinite line through line's ends.
    /// It returns 1 when that foot lies within the segment's bounding box and 0 otherwise. Example:
    /// line (0,0)-(10,0) and pt (4,7) give t = 40/100 = 0.4 and foot (4,0), so 1; pt (12,3) gives t
    /// = 1.2 and foot (12,0), so 0.
    /// </summary>
    internal static int ProjectPointToLine(ref SolriRo.ZLINE line, ref SolriRo.SgSimpleIntPoint pt, ref SolriRo.SgSimpleIntPoint propoint)
    {
        double mag, dx, dy;
        double ptdx, ptdy;
        int indic;
        long upy;
        long lowy;
        long batch;
        long smalx;
        SolriRo.SgSimpleIntPoint off_line_pt = new SolriRo.SgSimpleIntPoint();

        dx = line.x2 - line.x1;
        dy = line.y2 - line.y1;
        mag = dx*dx + dy*dy;
        if (mag != 0)
        {
            ptdx = pt.x - line.x1;
            ptdy = pt.y - line.y1;
            mag = (ptdx*dx + ptdy*dy) / mag;
            // Adds 0.5 then truncates toward zero when converting the foot to integer coordinates.
            off_line_pt.x = (long)(mag * dx + line.x1 + 0.5);
            off_line_pt.y = (long)((mag * dy + line.y1) + 0.5);
            propoint = off_line_pt;
        }
        else
        {
            // A zero-length line has no direction, so pt itself stands as the foot; it tests
            // inside only if it equals the line's single point.
            propoint = pt;
            off_line_pt = propoint;
        }
        if (line.x1 < line.x2)
            smalx = line.x1;
        else
            smalx = line.x2;

        if (off_line_pt.x >= smalx)
        {
            if (line.x1 > line.x2)
                batch = line.x1;
            else
                batch = line.x2;
            if (off_line_pt.x <= batch)
            {
                if (line.y1 < line.y2)
                    lowy = line.y1;
                else
                    lowy = line.y2;
                if (off_line_pt.y >= lowy)
                {
                    if (line.y1 > line.y2)
                        upy = line.y1;
                    else
                        upy = line.y2;
                    if (off_line_pt.y <= upy)
                        indic = 1;
                    else
                        indic = 0;
                }
                else
                    indic = 0;
            }
            else
                indic = 0;
        }
        else
            indic = 0;

        return(indic);
    }
    /// <summary>
    /// Same projection and box test as the ZLINE overload, taking the line as two points.
    /// </summary>
    internal static int ProjectPointToLine(ref SolriRo.SgSimpleIntPoint p1, ref SolriRo.SgSimpleIntPoint p2, ref SolriRo.SgSimpleIntPoint pt, ref SolriRo.SgSimpleIntPoint propoint)
    {
        double mag, dx, dy;
        double ptdx, ptdy;
        int indic;
        SolriRo.SgSimpleIntPoint off_line_pt = new SolriRo.SgSimpleIntPoint();

        dx = p2.x - p1.x;
        dy = p2.y - p1.y;
        mag = dx*dx + dy*dy;
        if(mag != 0)
        {
            ptdx = pt.x - p1.x;
            ptdy = pt.y - p1.y;
            mag = (ptdx*dx + ptdy*dy) / mag;
            off_line_pt.x = (long)(mag * dx + p1.x + 0.5);
            off_line_pt.y = (long)((mag * dy + p1.y) + 0.5);
            propoint = off_line_pt;
        }
        else
        {
            propoint = pt;
            off_line_pt = propoint;

        }

        if (off_line_pt.x >= System.Math.Min(p1.x, p2.x) &&
            off_line_pt.x <= System.Math.Max(p1.x, p2.x) &&
            off_line_pt.y >= System.Math.Min(p1.y, p2.y) &&
            off_line_pt.y <= System.Math.Max(p1.y, p2.y))
            indic = 1;
        else
            indic = 0;
        return(indic);

    }
    /// <summary>
    /// Returns 1 if pt lies exactly on the segment. After the box, axis-parallel and endpoint
    /// shortcuts, it builds a ray perpendicular to the segment through pt. It then accepts pt only
    /// if dx reports 1 and the crossing it returns is pt itself.
    /// </summary>
    internal static int PointOnSegment(ref SolriRo.SgSimpleIntLine line, ref SolriRo.SgSimpleIntPoint pt)
    {
        const long CS_CONSTANT = 9007199254740992L;
        long tmp;
        double dx, dy;
        int indic;
        long xmin, xmax, ymin, ymax, line1x, line1y;
        SolriRo.ZLINE ray = new SolriRo.ZLINE();
        SolriRo.SgSimpleIntPoint cross_pt = new SolriRo.SgSimpleIntPoint();
        SolriRo.ZLINE scaledline;

        xmin = System.Math.Min(line.p2.x, line.p1.x);
        xmax = System.Math.Max(line.p2.x, line.p1.x);
        ymin = System.Math.Min(line.p2.y, line.p1.y);
        ymax = System.Math.Max(line.p2.y, line.p1.y);

        // Outside the bounding box can never be on the segment; inside it, a vertical or
        // horizontal segment needs no further test.
        if((pt.x < xmin) || (pt.x > xmax) ||
           (pt.y < ymin) || (pt.y > ymax))
        {
            indic = 0;
        }
        else if (xmin == xmax) /*line is vertical*/
        {
            if (pt.x == xmin)
                indic = 1;
            else
                indic = 0;
        }
        else if (ymin == ymax) /*line is horizontal*/
        {
            if (pt.y == ymin)
                indic = 1;
            else
                indic = 0;
        }
        /* point is an end point of the line */
        else if ((pt.x == line.p1.x && pt.y == line.p1.y) ||
                 (pt.x == line.p2.x && pt.y == line.p2.y))
        {
            // Endpoints are accepted directly, without the perpendicular test.
            indic = 1;
        }

        else
        {
            // The ray's direction is the segment's direction turned a quarter turn, and it reaches
            // one segment-vector length to each side of pt.
            line1x= line.p2.x - line.p1.x;
            line1y= line.p2.y - line.p1.y;
            // If the ray's end coordinates would exceed CS_CONSTANT in size, the direction is
            // rescaled, keeping its slope, so that its larger component is pulled back below
            // CS_CONSTANT by pt's larger coordinate.
            if (System.Math.Abs((double)pt.x - (double)line1y) > CS_CONSTANT ||
                System.Math.Abs((double)pt.y + (double)line1x) > CS_CONSTANT ||
                System.Math.Abs((double)pt.x + (double)line1y) > CS_CONSTANT ||
                System.Math.Abs((double)pt.y - (double)line1x) > CS_CONSTANT)
            {
                if (System.Math.Abs(line1x) > System.Math.Abs(line1y))
                {
                    tmp = line1y;
                    dy = (double) tmp / (double) line1x;
                    tmp = (CS_CONSTANT - (pt.y+1) < (CS_CONSTANT - (pt.x+1))) ?
                    (CS_CONSTANT - (pt.y+1)) : (CS_CONSTANT - (pt.x+1));

                    line1y = (long)(tmp*dy);
                    line1x = tmp;
                }
                else
                {
                    tmp = line1x;
                    dx = (double) tmp / (double) line1y;
                    tmp = (CS_CONSTANT - (pt.y+1) < (CS_CONSTANT - (pt.x+1))) ?
                    (CS_CONSTANT - (pt.y+1)) : (CS_CONSTANT - (pt.x+1));

                    line1y = tmp;
                    line1x = (long)(tmp*dx);

                }


            }


            ray.x1 = pt.x - line1y;
            ray.y1 = pt.y + line1x;
            ray.x2 = pt.x + line1y;
            ray.y2 = pt.y - line1x;

            scaledline = new SolriRo.ZLINE();
            dw(ref scaledline, ref line);
            // Qualified with Module because the local double named dx hides the method's simple
            // name inside this method.
            if (Module.dx(ref scaledline, ref ray, ref cross_pt) != 1)
            {
                indic = 0;
            }
            else
            {
                if (cross_pt.x == pt.x && cross_pt.y == pt.y)
                    indic = 1;
                else
                    indic = 0;
            }
        }
            return(indic);

    }
    /// <summary>
    /// Fills line with the segment frompt-topt shifted sideways by dist. The shift is perpendicular
    /// to the segment, with each shift component rounded half away from zero. A zero-length segment
    /// leaves line unchanged. Example: (0,0) to (10,0) with dist 3 gives a shift of (0,-3), so line
    /// runs (0,-3) to (10,-3).
    /// </summary>
    internal static void OffsetSegment(ref SolriRo.SgSimpleIntPoint frompt, ref SolriRo.SgSimpleIntPoint topt, double dist, ref SolriRo.SgSimpleIntLine line)
    {
        double dx, dy;
        long  perpx = 0;  /* perpendicular distance */
        long  perpy = 0;  /* perpendicular distance */
        double frac;
        double dist_home;

        dy = topt.y - frompt.y;
        dx = -(topt.x - frompt.x);

        dist_home = dy*dy + dx* dx;
        if (dist_home > 0)
        {
            dist /= System.Math.Sqrt(dist_home);
            dy *= dist;
            dx *= dist;
            /* Perpendicular distance -should be on the right looking from p1 to p2 */
            if(dy < 0)
                frac = dy - 0.5;
            else
                frac = dy + 0.5;

            // dy is rotated into the x shift and the negated x change into the y shift, which
            // turns the direction a quarter turn clockwise.
            perpx  = (long)frac;
            if(dx < 0)
               frac = dx - 0.5;
            else
                   frac = dx + 0.5;
            perpy  = (long)frac;
            line.p1.x = frompt.x + perpx;
            line.p1.y = frompt.y + perpy;
            line.p2.x = topt.x + perpx;
            line.p2.y = topt.y + perpy;
        }

    }
    /// <summary>
    /// Cross product of (pt - p2) and (p1 - p2): positive when pt is right of the direction from p2
    /// to p1, negative when left, and 0 when the three points are collinear. Example: p1 (0,10), p2
    /// (0,0) and pt (5,5) give 5*10 - 0*5 = 50.
    /// </summary>
    internal static double SideOfLine(ref SolriRo.SgSimpleIntPoint p1, ref SolriRo.SgSimpleIntPoint p2, ref SolriRo.SgSimpleIntPoint pt)
    {
        double subtend;

		subtend=(double)(pt.x-p2.x)*(double)(p1.y-p2.y) -
     	       (double)(p1.x-p2.x)*(double)(pt.y-p2.y);
       return((double)subtend);

    }
    /// <summary>
    /// Euclidean distance between two points, 0 when they coincide.
    /// </summary>
    internal static double PointDistance(ref SolriRo.SgSimpleIntPoint p1, ref SolriRo.SgSimpleIntPoint p2)
    {
        double dx, dy, dr;

	    dx = p1.x - p2.x;
	    dy = p1.y - p2.y;
	    dr = dy*dy + dx*dx;
	    if (dr != 0)
	        dr = System.Math.Sqrt(dr);
	    return(dr);

    }
    /// <summary>
    /// Sets win to the bounding box of an arc running counterclockwise from p1 to p2 around center.
    /// It starts from the box of the two endpoints, then pushes out to the circle's extreme on each
    /// axis the arc crosses; rad adds 1 to the truncated radius.
    /// </summary>
    internal static void ArcEnvelope(ref SolriRo.POSARC arc, ref SolriRo.ENVELOPE win)
    {
        long rad;
        long dx, dy;
        int beg_quad, end_quad;

        win.minx = (arc.p1.x < arc.p2.x) ? arc.p1.x : arc.p2.x;
        win.maxx = (arc.p1.x > arc.p2.x) ? arc.p1.x : arc.p2.x;
        win.miny = (arc.p1.y < arc.p2.y) ? arc.p1.y : arc.p2.y;
        win.maxy = (arc.p1.y > arc.p2.y) ? arc.p1.y : arc.p2.y;

        rad = (long)arc.radius + 1;

        dx = arc.p1.x - arc.center.x;
        dy = arc.p1.y - arc.center.y;

        // Quadrants run counterclockwise, and each includes the axis where it starts. 0 covers x >
        // 0, y >= 0; 1 covers x <= 0, y > 0; 2 covers x < 0, y <= 0; 3 covers x >= 0, y < 0. 4
        // marks a point at the center.
        if (dx != 0)
        {
            if (dx < 0)
            {
                if (dy <= 0)
                    beg_quad = 2;
                else
                    beg_quad = 1;
            }
            else
            {
                if (dy >= 0)
                    beg_quad = 0;
                else
                    beg_quad = 3;
            }
        }
        else
        {
            if (dy != 0)
            {
                if (dy < 0)
                    beg_quad = 3;
                else
                    beg_quad = 1;
            }
            else
                beg_quad = 4;
        }

        dx = arc.p2.x - arc.center.x;
        dy = arc.p2.y - arc.center.y;

        if (dx != 0)
        {
            if (dx < 0)
            {
                if (dy <= 0)
                    end_quad = 2;
                else
                    end_quad = 1;
            }
            else
            {
                if(dy >= 0)
                    end_quad = 0;
                else
                    end_quad = 3;
            }
         }
         else
         {
            if (dy != 0)
            {
                if (dy < 0)
                    end_quad = 3;
                else
                    end_quad = 1;
            }
            else
                end_quad = 4;
        }
        // When both ends share a quadrant, p2 lying behind p1 in counterclockwise order means the
        // arc goes almost all the way round, so the full circle's box is used; an end at the
        // center also takes the full box.
        if(beg_quad == end_quad)
        {
            switch(beg_quad)
            {
                    case 0:
                        if(arc.p2.x >= arc.p1.x && arc.p2.y <= arc.p1.y)
                        {
                            win.minx = arc.center.x-rad;
                            win.maxx = arc.center.x+rad;
                            win.miny = arc.center.y-rad;
                            win.maxy = arc.center.y+rad;
                        }
                        break;

                    case 1:
                        if(arc.p2.x >= arc.p1.x && arc.p2.y >= arc.p1.y)
                        {
                            win.minx = arc.center.x-rad;
                            win.maxx = arc.center.x+rad;
                            win.miny = arc.center.y-rad;
                            win.maxy = arc.center.y+rad;
                        }
                        break;
                    case 2:
                        if(arc.p2.x <= arc.p1.x && arc.p2.y >= arc.p1.y)
                        {
                            win.minx = arc.center.x-rad;
                            win.maxx = arc.center.x+rad;
                            win.miny = arc.center.y-rad;
                            win.maxy = arc.center.y+rad;
                        }
                        break;
                    case 3:
                        if(arc.p2.x <= arc.p1.x && arc.p2.y <= arc.p1.y)
                        {
                            win.minx = arc.center.x-rad;
                            win.maxx = arc.center.x+rad;
                            win.miny = arc.center.y-rad;
                            win.maxy = arc.center.y+rad;
                        }
                        break;
                    default:
                        win.minx = arc.center.x-rad;
                        win.maxx = arc.center.x+rad;
                        win.miny = arc.center.y-rad;
                        win.maxy = arc.center.y+rad;
                        break;
            }
        }

        else
        {
            // Adding 4 lets the loop step forward across the wrap from quadrant 3 back to 0; cases
            // 4 to 6 repeat 0 to 2 for this reason.
            if (end_quad < beg_quad)
            end_quad += 4;

            for(; beg_quad <end_quad; ++beg_quad)
            {
                switch (beg_quad)
                {

                // Leaving quadrant 0 crosses the positive y axis (top), 1 the negative x axis
                // (left), 2 the negative y axis (bottom), and 3 the positive x axis (right).
                case 0:
                case 4:
                    win.maxy = arc.center.y+rad;
                    break;
                case 1:
                case 5:
                    win.minx = arc.center.x-rad;
                    break;
                case 2:
                case 6:
                    win.miny = arc.center.y-rad;
                    break;
                case 3:
                    win.maxx = arc.center.x+rad;
                    break;

                }/*end switch*/



            }



        }




    }
    /// <summary>
    /// Fills ct.vect with rays unit directions in order of increasing angle from -pi, each with its
    /// sine, cosine and its angle scaled by 6e8 and truncated to int. Returns -2000 unless rays is
    /// at least 8 and a multiple of 4; ct.vect must hold rays entries. Example: 8 rays step by pi/4
    /// from -pi to 3pi/4.
    /// </summary>
    internal static int BuildCircleTemplate(SolriRo.SE_CIRCLE_TEMPLATE ct)
    {
        int i, k;
        double ca, ssca, cca;
        double s_ca, half_pi;
        int iRet;

        int rays = ct.rays;

        if(rays < 8 || (rays%4 != 0) )
        {
            iRet = -2000;
        }
        else
        {
            half_pi = System.Math.PI / 2;

            // The angle step is 2*pi/rays, and rays then becomes the size of one quarter.
            s_ca = System.Math.PI / (rays / 2);
            rays /= 4;

            for (i = 0; i < rays; i++)
            {
                ca = s_ca * i;
                ssca = System.Math.Sin(ca);
                cca = System.Math.Cos(ca);

                // Each step fills the same slot in all four quarter blocks, rotated by -pi, -pi/2,
                // 0 and +pi/2, using the identities for those shifts so only one sine and cosine
                // are computed.
                k = i;
                ct.vect[k].rayvalue = (int)((ca - System.Math.PI) * 6e8);
                ct.vect[k].sine = -ssca;
                ct.vect[k].cosine = -cca;
                k += rays;
                ct.vect[k].rayvalue = (int)((ca - half_pi) * 6e8);
                ct.vect[k].sine = -cca;
                ct.vect[k].cosine = ssca;
                k += rays;
                ct.vect[k].rayvalue = (int)(ca * 6e8);
                ct.vect[k].sine = ssca;
                ct.vect[k].cosine = cca;
                k += rays;
                ct.vect[k].rayvalue = (int)((ca + half_pi) * 6e8);
                ct.vect[k].sine = cca;
                ct.vect[k].cosine = -ssca;
            }
            iRet = 0;
        }
        return (iRet);
    }
}
