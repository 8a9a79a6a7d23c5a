/*
 * Rebuilds polygon features from rings and shells, returning 0 on success or a negative code on
 * failure. ChainLinesByAngle pairs lines that meet at a point by their leaving angle. NestShells
 * numbers parts by containment, and JoinShells writes vc.shellbase into vc.feat with (-1,0)
 * separators between parts. JoinShells accepts only runs of equal partno, each led by an OUTER
 * shell and followed by INNER ones. SplitRingsAndHoles and SplitSelfTouchingRings rewrite an
 * SgShapeRecord's point list in place. They build their results in new or workspace arrays and
 * replace feat's points only at the end.
 */
using System;
using SolriRo;

internal partial class Module
{
  /// <summary>
  /// Lines are sorted by the coordinates of ip1, read from vc.pbase through LDComp, and each line's
  /// index becomes its sorted position. Within each group of lines sharing an ip1 point, those
  /// indices are rotated in angle order. Then every line's ends are swapped and the list is sorted
  /// again. Returns -2030 when a checked group holds a single line, else 0.
  /// </summary>
  internal static int ChainLinesByAngle(
  ref VDATA vc)
{
    int i, j, k, m, n, tsize, vnum;
    int l;
    // Scratch for one group of lines sharing an ip1 point, filled as vec[0..tsize-1].
    VF_VECT[] vec = new VF_VECT[100];
    vc.turns = 0;
    LDComp LDCompInst = new LDComp();
    LDCompInst.m_pt = vc.pbase;

    // sort all lines based on the coordinate of ip1 point
    // and try to find out same start-points lines
    Array.Sort<VF_LDEX>(
        vc.rm.lbase, 0, vc.rm.strings, LDCompInst);

    // store the toporaphy index in the sorted lines
    for (l = 0, n = vc.rm.strings, i = 0; l < n; l++, i++)
        vc.rm.lbase[l].index = i;

    // The inner loop leaves k on the first line of the next group and the loop increment moves one
    // past it, so m = k - 1 lands on that group's first line. Example: groups at 0-1 and 2-4 give
    // k = 2 after the first group, then k = 3 and m = 2.
    for (k = 1, n = vc.rm.strings; k < n; k++)
    {
        // m is a index of first line with the same ip1 value
        m = k - 1;

        /* vec[z], z = 0, ..., tsize-1 */
        i = 0;
        vec[i].line = vc.rm.lbase[m];

        tsize = i + 1;
        for ( ;
            k < n
         && vc.pbase[vc.rm.lbase[m].ip1].x ==
             vc.pbase[vc.rm.lbase[k].ip1].x
         && vc.pbase[vc.rm.lbase[m].ip1].y ==
             vc.pbase[vc.rm.lbase[k].ip1].y ;
             k++)
            vec[tsize++].line = vc.rm.lbase[k];

        vnum = tsize - 0;
        if (vnum < 2) return (-2030);
        // With exactly two lines the cyclic order is just a swap of their indices, so each refers
        // to the other.
        if (vnum == 2)
        {
            // swap
            i = vc.rm.lbase[m].index;
            vc.rm.lbase[m].index = vc.rm.lbase[m + 1].index;
            vc.rm.lbase[m + 1].index = i;
            continue;
        }

        // turns adds only the sizes of groups of three or more lines.
        vc.turns += vnum;
        for (i = 0; i < tsize; i++)
        {
            ref VF_VECT vec_i = ref vec[i];
            if (vec_i.line.ip2 > vec_i.line.ip1)
                j = vec_i.line.ip1 + 1;
            else j = vec_i.line.ip1 - 1;
            // dy holds the x difference and dx the y difference, so Atan2(dx, dy) is atan2(Δy,
            // Δx). That is the angle, in radians from -π to π, of the first segment leaving the
            // shared point toward ip2. Example: shared point (0,0) and neighbour (0,5) give π/2.
            double dy = vc.pbase[j].x - vc.pbase[vec_i.line.ip1].x;
            double dx = vc.pbase[j].y - vc.pbase[vec_i.line.ip1].y;
            vec_i.vector = Math.Atan2(dx, dy);
        }

        i = 0;
        VectComp VectCompInst = new VectComp();
        Array.Sort<VF_VECT>(
            vec, 0, vnum, VectCompInst);

        // After VectComp's sort each line takes the index of the next line and the first index
        // moves to the last, a rotation by one. Example: indices 4, 5, 6 become 5, 6, 4.
        i = vec[0].line.index;
        for (j = 1; j < tsize; j++)
            vec[j - 1].line.index = vec[j].line.index;
        vec[tsize - 1].line.index = i;
        // Writes the group back in VectComp order from position m.
        for (i = 0; i < tsize; i++)
            vc.rm.lbase[m++] = vec[i].line;
    }
    // Swapping ip1 and ip2 on every line lets the following sort group lines by their other end.
    for (k = 0, n = vc.rm.strings ; k < n; k++)
    {
        i = vc.rm.lbase[k].ip1;
        vc.rm.lbase[k].ip1 = vc.rm.lbase[k].ip2;
        vc.rm.lbase[k].ip2 = i;
    }

    // Sort back
    Array.Sort<VF_LDEX>(vc.rm.lbase, 0, vc.rm.strings, LDCompInst);
    return (0);
}

/// <summary>
/// Merges vc.shellbase into one polygon in vc.feat. The first pass checks the run layout and
/// returns -2008 on any other layout or when there are no shells. The second pass appends each
/// part's points, z and m values and sums the stored shell areas.
/// </summary>
internal static int JoinShells(
ref VDATA vc)
{
    int sh = 0;
    int icount;
    int nshl;
    uint pid;

    nshl = vc.shells;
    for (icount = 0; sh < nshl ; icount++)
    {
        if (vc.shellbase[sh].type != (short)SHTYPE.OUTER) return (-2008);
        int firstsh = sh;
        sh++;
        while (sh < nshl && vc.shellbase[firstsh].partno == vc.shellbase[sh].partno)
        {
            if (vc.shellbase[sh].type != (short)SHTYPE.INNER) return (-2008);
            sh++;
        }
    }
    if (icount < 1) return (-2008);
    sh = 0;
    vc.feat.entity = (short)Entity.POLY;
    vc.feat.numofpts = 0;
    // feat.win starts as the first shell's window and is widened only by the leading shell of each
    // part; INNER shell windows are not read.
    vc.feat.win = vc.shellbase[sh].win;
    vc.feat.area = 0.0d;

    int offset = 0;
    do
    {
        ref SHELL shd = ref vc.shellbase[sh];
        // A (-1,0) point with z 0 and m -1 separates parts. The outer and inner shells of one part
        // are written back to back with no marker between them.
        if (sh != 0)
        {
            vc.feat.pt[offset].x = -1L;
            vc.feat.pt[offset].y = 0L;
            if (vc.zbase != null)
                vc.feat.zpt[offset] = 0L;
            if (vc.mbase != null)
                vc.feat.mval[offset] = -1L;
            offset += 1;
        }

        pid = shd.partno;
        if (shd.win.minx < vc.feat.win.minx)
            vc.feat.win.minx = shd.win.minx;
        if (shd.win.maxx > vc.feat.win.maxx)
            vc.feat.win.maxx = shd.win.maxx;
        if (shd.win.miny < vc.feat.win.miny)
            vc.feat.win.miny = shd.win.miny;
        if (shd.win.maxy > vc.feat.win.maxy)
            vc.feat.win.maxy = shd.win.maxy;
        do {
            ref SHELL shi = ref vc.shellbase[sh];
            vc.feat.area += shi.area;
            // ifirst and ilast are inclusive: ifirst 10 and ilast 14 copy 5 points.
            icount = shi.ilast - shi.ifirst + 1;
            Array.Copy(vc.pbase, shi.ifirst, vc.feat.pt, offset, icount);
            if (vc.zbase != null)
                Array.Copy(vc.zbase, shi.ifirst, vc.feat.zpt, offset, icount);
            if (vc.mbase != null)
                Array.Copy(vc.mbase, shi.ifirst, vc.feat.mval, offset, icount);
            offset += icount;
            sh++;
        } while (sh < nshl && vc.shellbase[sh].partno == pid);
    } while (sh < nshl);
    vc.feat.numofpts = offset;
    // pid holds the partno of the last part. Because NestShells numbers parts 1, 2, ..., a value above 1
    // marks several parts.
    if (pid > 1)
        vc.feat.entity |= (short)Entity.MULTIPOLY;

    return (0);
}

/// <summary>
/// Sorts shells with ShellAreaComp, then walks them from last to first. Each shell tries only the
/// shells after it as containers, and the first match wins. Returns -2034 when an OUTER shell lies
/// in a shell that is not INNER, -2008 when no shells are kept, else 0.
/// </summary>
internal static int NestShells(
ref VDATA vc)
{
    int i, j;
    int parity;
    int isecond, nextty;
    SgSimpleIntPoint midp;
    parity = 1;
    if (vc.shells > 1)
    {
        ShellAreaComp ShellAreaCompInst = new ShellAreaComp();
        Array.Sort<SHELL>(
            vc.shellbase, 0, vc.shells, ShellAreaCompInst);
    }

    midp = new SgSimpleIntPoint();

    for (i = vc.shells - 1; i >= 0; i--)
    {
        ref SHELL shi = ref vc.shellbase[i];
        if (shi.type == (short)SHTYPE.OUTER)
        {
            // OUTER shells get partno 1, 2, 3 in the order this backward walk meets them, which
            // lets JoinShells treat a last partno above 1 as several parts.
            shi.partno = (uint)parity;
            parity += 1;
        }
        isecond = 0;
        j = shi.ifirst;
        nextty = shi.ilast;
        // middle point between first, second
        long tx, ty;
        // The test point is the midpoint of the first edge whose halved offsets are not both zero.
        // Integer division truncates, so edge (0,0)->(1,0) gives tx 0, ty 0 and is skipped. The
        // loop stops at ilast even if no edge qualifies.
        do
        {
            tx = (vc.pbase[j + 1].x - vc.pbase[j].x) / 2L;
            ty = (vc.pbase[j + 1].y - vc.pbase[j].y) / 2L;
            midp.x = vc.pbase[j].x + tx;
            midp.y = vc.pbase[j].y + ty;
            j += 1;
        } while ( j < nextty && (tx == 0L && ty == 0L));

        for (j = i + 1; j <= vc.shells - 1; j++)
        {
            ref SHELL shj = ref vc.shellbase[j];
            // Containment means shi's window lies within shj's and vf_pointinshell returns nonzero
            // for the midpoint. OTHERS shells skip the search.
            if (shi.type != (short)SHTYPE.OTHERS &&
                shi.win.minx >= shj.win.minx &&
                shi.win.miny >= shj.win.miny &&
                shi.win.maxx <= shj.win.maxx &&
                shi.win.maxy <= shj.win.maxy &&
                vf_pointinshell(ref shj, ref midp, ref vc) != 0)
            {
                switch (shi.type)
                {
                    // An OUTER shell inside an INNER shell keeps its own part; inside any other
                    // type it is an error.
                    case (short)SHTYPE.OUTER:
                        if (shj.type != (short)SHTYPE.INNER)
                            return (-2034);
                        break;
                    case (short)SHTYPE.INNER:
                        if (shj.type == (short)SHTYPE.OUTER)
                        {
                            shi.partno = shj.partno;
                            // if j has outer, i is stored as inner
                            isecond = 1;
                        }
                        break;
                    default:
                        break;
                }
                // The search ends at the first container, so an INNER shell inside an INNER shell
                // never takes a partno.
                break;
            }
        }
        // An INNER shell with no OUTER container is marked OTHERS with partno 65535.
        if (shi.type == (short)SHTYPE.INNER && isecond == 0)
        {
            shi.partno = 65535u;
            shi.type = (short)SHTYPE.OTHERS;
        }
    }
    // sort back
    if (vc.shells > 1)
    {
        ShellNumberComp ShellNumberCompInst = new ShellNumberComp();
        Array.Sort<SHELL>(
            vc.shellbase, 0, vc.shells, ShellNumberCompInst);
    }

    // After ShellNumberComp's sort, vc.shells is cut at the first shell with partno 65535, leaving
    // it and all later shells out.
    for (i = 0, j = vc.shells; i < j ; i++)
        if (vc.shellbase[i].partno == 65535u ) break;

    vc.shells = i;
    if (vc.shells == 0) return (-2008);
    return (0);
}

/// <summary>
/// Resets area and length by the masked entity type: points and nets get zero for both, arcs and
/// sequents get ShapeLength and zero area, and polygons get both. For polygons the test-then-XOR
/// only clears the REPAIRED and NODUPLICATES bits. Other types are untouched, and the result is
/// always 0.
/// </summary>
internal static int RecomputeAreaLength(
ref VDATA vc)
{
    switch(vc.feat.entity & ((short)Entity.MASK))
    {
    case (short) Entity.POINT:
    case (short) Entity.NET:
        vc.feat.area = 0d;
        vc.feat.len  = 0d;
        break;
    case (short) Entity.ARC:
    case (short) Entity.SEQUENT:
        vc.feat.area = 0d;
        vc.feat.len = ShapeLength(vc.feat);
        break;
    case (short) Entity.POLY:
        if ((vc.feat.status_mask & (short)STATUS.REPAIRED) != 0)
            vc.feat.status_mask ^= (short)STATUS.REPAIRED;
        vc.feat.area = ShapeArea(vc.feat);
        vc.feat.len = ShapeLength(vc.feat);
        if ((vc.feat.status_mask & (short)STATUS.NODUPLICATES) != 0)
            vc.feat.status_mask ^= (short)STATUS.NODUPLICATES;
        break;
    default:
        break;
    }
    return 0;
}

/// <summary>
/// Takes a point list of closed rings without separators, each ring ending where its first point
/// recurs. Rewrites feat with outer rings separated by (-1,0), each followed by its holes behind
/// (-1,-1) markers. Returns -2002 for a null feature or point array and -2016 for any negative
/// coordinate. Returns -2030 for a ring that never closes or closes on the very next point.
/// </summary>
internal static int SplitRingsAndHoles(SgShapeRecord feat)
{
    SgSimpleIntPoint[] pp;
    long[] zp, mp;
    int i, j, k, m, n, ringnumber;
    SgSimpleIntPoint pdun;
    POLY_SHELL[] ps;
    int ipl;
    int ringi;
    ENVELOPE mind;

    pdun = new SgSimpleIntPoint();
    mind = new ENVELOPE();
    if(feat == null) return(-2002);
    if(feat.pt == null)return(-2002);
    pp = feat.pt;
    zp = feat.zpt == null ? null : feat.zpt;
    mp = feat.mval == null ? null : feat.mval;

    // Check for (-1,0) or (-1,-1)
    for(i = 0, n = feat.numofpts; i < n; i++)
    {
        // Separators use -1 in x, so input already carrying separators is refused here.
        if(pp[i].x < 0 || pp[i].y < 0)return(-2016);
    }

    // Number of ring
    for(i = 0, ringnumber = 0; i < n; ringnumber++, i = j + 1)
    {
        // A ring starting at i ends at the next j with the same point, and the next ring starts at
        // j + 1. Example: A B C A D E F D gives rings 0..3 and 4..7, ringnumber 2; a ring A A
        // fails j - i < 2.
        for(j = i + 1; j < n && (pp[j].x != pp[i].x || pp[j].y != pp[i].y);
        j++);
        if(j >= n || j - i < 2)return(-2030);
    }

    // A single ring keeps its points and order; only win and entity change. Skipping points equal
    // to the first does not change the bounds, since the first point seeds them.
    if(ringnumber == 1)
    {
        // MBR
        i= 0;
        mind.maxx = pp[i].x;
        mind.minx = mind.maxx;
        mind.maxy = pp[i].y;
        mind.miny = mind.maxy;
        for(j = i + 1; j < n; j++)
        {
            if(pp[j].x != pp[i].x || pp[j].y != pp[i].y)
            {
                if(pp[j].x < mind.minx)mind.minx = pp[j].x;
                else if(pp[j].x > mind.maxx)mind.maxx = pp[j].x;

                if(pp[j].y < mind.miny)mind.miny = pp[j].y;
                else if(pp[j].y > mind.maxy)mind.maxy = pp[j].y;
            }
        }
        feat.win = mind;
        feat.entity = (short)Entity.POLY;
        return 0;
    }


    ps = new POLY_SHELL[ringnumber];
    // Start end the coordinates of each ring
    for(i = 0, ringnumber = 0; i < n; ringnumber++, i = j + 1)
    {
        mind.maxx = pp[i].x;
        mind.minx = mind.maxx;
        mind.maxy = pp[i].y;
        mind.miny = mind.maxy;
        for(j = i + 1; j < n && (pp[j].x != pp[i].x || pp[j].y != pp[i].y); j++)
        {
            if(pp[j].x < mind.minx)mind.minx = pp[j].x;
            else if(pp[j].x > mind.maxx)mind.maxx = pp[j].x;

            if(pp[j].y < mind.miny)mind.miny = pp[j].y;
            else if(pp[j].y > mind.maxy)mind.maxy = pp[j].y;
        }
        // Rings with j - i == 2, such as A B A, passed the count but are dropped here.
        // Decrementing ringnumber reuses the slot, so tail slots of ps stay unused.
        if(j - i < 3)
        {
            ringnumber--;
            continue;
        }

        ps[ringnumber].win = mind;
        ps[ringnumber].istart = i;
        ps[ringnumber].iend = j;
        ps[ringnumber].inside = 0;
        ps[ringnumber].type = (short)SHTYPE.OUTER;
        // Areas are stored as absolute values, so the sort compares size whatever the orientation.
        ps[ringnumber].area = RingSignedArea(pp, i, j);
        if(ps[ringnumber].area < 0)ps[ringnumber].area = -ps[ringnumber].area;
    }
    // till this, the number of polyshell is "ringnumber".
    ringnumber--;

    // we need to find the border shell
    // so from the smaller area, we search the ploygon which has larger area
    ShellAreaSorter ShellAreaSorterInst = new ShellAreaSorter();
    // Sorts only the filled entries 0..ringnumber. The last entry is never tested for containment
    // and stays OUTER with inside 0.
    Array.Sort<POLY_SHELL>(
        ps, 0, ringnumber + 1, ShellAreaSorterInst);

    // Check for a polyshell inside a poly.shell
    for(i = ringnumber - 1; i >= 0; i--)
    {
        ref POLY_SHELL psi = ref ps[i];
        int test_index;

        // find some point in the ring polyshell which is not in the edge of its rings
        for (test_index = psi.istart; test_index < psi.iend; test_index++)
        {
            // Takes the midpoint of the first edge whose truncated midpoint differs from both
            // ends; edges one unit long give a midpoint equal to an end and are passed over.
            pdun.x = pp[test_index].x + (pp[test_index + 1].x - pp[test_index].x) / 2;
            pdun.y = pp[test_index].y + (pp[test_index + 1].y - pp[test_index].y) / 2;
            if ((pdun.x != pp[test_index].x || pdun.y != pp[test_index].y) && (pdun.x != pp[test_index + 1].x || pdun.y != pp[test_index + 1].y)) break;
        }

        // inside 0 means no container. A container always has j > i >= 0, so index 0 is never a
        // real one, and the search stops at the first match.
        for (j = i + 1; psi.inside == 0 && j <= ringnumber; j++)
        {
            ref POLY_SHELL pe = ref ps[j];
            if (psi.win.minx >= pe.win.minx &&
                psi.win.miny >= pe.win.miny &&
                psi.win.maxx <= pe.win.maxx &&
                psi.win.maxy <= pe.win.maxy &&
                dv(ref pdun, pp, pe.istart, pe.iend) != 0)
            {
                // A ring inside an OUTER ring becomes INNER. A ring inside an INNER ring stays
                // OUTER, an island that is written as its own part.
                psi.inside = j;
                if (pe.type == (short)SHTYPE.OUTER)
                    psi.type = (short)SHTYPE.INNER;
            }
        }
    }

    // Recreate the feature

    // Rearange points sequence
    k = 0; // count
    // Room for every point plus one separator per ring: numofpts + (ringnumber + 1).
    SgSimpleIntPoint[] temporary_points = new SgSimpleIntPoint[feat.numofpts + ringnumber + 1];
    
    long[] tz = null;
    long[] tm = null;
    if(zp != null)
        tz = new long[feat.numofpts + ringnumber + 1];
    if (mp != null)
        tm = new long[feat.numofpts + ringnumber + 1];
    // From the last entry down, each OUTER ring is written, then every ring whose inside is that
    // ring.
    for(i = ringnumber, m = 0; i >= 0; i--)
    {
        ref POLY_SHELL psi = ref ps[i];
        if(psi.type != (short)SHTYPE.OUTER)continue;
        // (-1,0) goes only between parts; the first part has none.
        if(m != 0)
        {
            temporary_points[k].x = -1;
            temporary_points[k].y = 0;
            if(zp != null) tz[k] = 0;
            if (mp != null) tm[k] = 0;
            k++;
        }
        m++;
        // istart..iend is inclusive, so the closing point is copied too.
        ipl = psi.iend - psi.istart + 1;
        Array.Copy((Array)pp, psi.istart, (Array)temporary_points, k, ipl);
        if(zp != null)
            Array.Copy((Array)zp, psi.istart, (Array)tz, k, ipl);
        if (mp != null)
            Array.Copy((Array)mp, psi.istart, (Array)tm, k, ipl);
        k += ipl;

        // Process shells
        ringi = i;
        for(j = i - 1; j >= 0; j--)
        {
            ref POLY_SHELL psj = ref ps[j];
            if(psj.inside != ringi)continue;
            temporary_points[k].x = -1;
            temporary_points[k].y = -1;
            if(zp != null) tz[k] = 0;
            if (mp != null) tm[k] = 0;
            k++;
            ipl = psj.iend - psj.istart + 1;
            Array.Copy((Array)pp, psj.istart, (Array)temporary_points, k, ipl);
            if(zp != null)
                Array.Copy((Array)zp, psj.istart, (Array)tz, k, ipl);
            if (mp != null)
                Array.Copy((Array)mp, psj.istart, (Array)tm, k, ipl);
            k += ipl;
        }
    }
    feat.numofpts = k;
    feat.pt = temporary_points;
    feat.alloc_size = feat.pt.Length;
    if(zp != null)
        feat.zpt = tz;
    if (mp != null)
        feat.mval = tm;
    // m counts the OUTER rings written; more than one marks MULTIPOLY.
    if(m > 1)
        feat.entity = (short)((short)Entity.POLY | (short)Entity.MULTIPOLY);
    else feat.entity = (short)Entity.POLY;

    // Find window
    feat.win = ps[0].win;
    // The window is the union over every filled ring entry, holes included.
    for(i = 1; i <= ringnumber; i++)
    {
        ref POLY_SHELL psi = ref ps[i];
        if(psi.win.minx < feat.win.minx)feat.win.minx = psi.win.minx;
        if(psi.win.miny < feat.win.miny)feat.win.miny = psi.win.miny;
        if(psi.win.maxx > feat.win.maxx)feat.win.maxx = psi.win.maxx;
        if(psi.win.maxy > feat.win.maxy)feat.win.maxy = psi.win.maxy;
    }

    return 0;
}


/// <summary>
/// SplitSelfTouchingRings with parse_only 0, the oq path.
/// </summary>
internal static int ol(SgShapeRecord feat)
{
    int e = SplitSelfTouchingRings(feat, 0);
    return e;
}
    
/// <summary>
/// SplitSelfTouchingRings with parse_only 1: the WriteRingPieces path, with area reported as zero.
/// </summary>
internal static int om(SgShapeRecord feat)
{
    int e = SplitSelfTouchingRings(feat, 1);
    return e;
}
    
/// <summary>
/// Finds the nodes where each ring touches itself, the coordinates that occur more than once, and
/// rebuilds the feature with the rings split there. parse_only 1 takes the WriteRingPieces path and reports zero
/// area. Returns -2030 when a ring has fewer than two nodes or its first and last points are not
/// nodes.
/// </summary>
internal static int SplitSelfTouchingRings(SgShapeRecord feat, int parse_only)
{
    int i, j, k, l, m, n;
    double area;
    PolyNodeSorter1 PolyNodeSorter1Inst;
    PolyNodeSorter2 PolyNodeSorter2Inst;
    int sp;
    VERROT_WORKSPACE wk;

    wk = new VERROT_WORKSPACE();
    // Buffer size is numofpts / 3 * 4 + 4 with integer division: 9 or 10 points both give 16.
    sp = feat.numofpts / 3 * 4 + 4;
    // Allocation working storage
    wk.feat = new SgShapeRecord();
    wk.feat.area = 0;
    n = sp;
    wk.feat.pt = new SgSimpleIntPoint[n];
    wk.feat.alloc_size = n;
    wk.feat.numofpts = 0;
    if (feat.zpt != null)
    {
        wk.feat.zpt = new long[n];
    }
    else
        wk.feat.zpt = null;
    if (feat.mval != null)
    {
        wk.feat.mval = new long[n];
    }
    else
        wk.feat.mval = null;

    n = feat.numofpts * 2;
    wk.nodebase = new POLYNODE[n];
    wk.ifnode = 0;
    m = 0; // start from the first point of the ring shell
    n = feat.numofpts;
    PolyNodeSorter1Inst = new PolyNodeSorter1();
    PolyNodeSorter1Inst.m_pts = feat.pt;
    PolyNodeSorter2Inst = new PolyNodeSorter2();
    //> for each ring
    for (i = 0; m < n; m = i + 1)
    {
        // find the end of ring ->i
        for (i = m; i < n && (feat.pt[i].x != -1 || feat.pt[i].y != 0); i++) ;
        // wk.ilnode - wk.ifnode means pointnum
        wk.ilnode = wk.ifnode;
        // Every point index m..i-1 of the ring becomes a node candidate; the (-1,0) delimiter at i
        // is left out.
        for (k = m; k < i; k++)
        {
            wk.nodebase[wk.ilnode].inode = k;
            wk.ilnode++;
        }
        // sort points in the ring by x, y values
        k = wk.ilnode - wk.ifnode;
        Array.Sort<POLYNODE>(wk.nodebase, wk.ifnode, k, PolyNodeSorter1Inst);
        j = wk.ifnode;
        //> Keep only the points that occur more than once
        for (k = wk.ifnode; k < wk.ilnode; k = l)
        {
            // for each sorted array element find all points l with same x, y values
            for (l = k + 1; l < wk.ilnode && ga(ref feat.pt[wk.nodebase[k].inode],
                ref feat.pt[wk.nodebase[l].inode]) == 0; l++) ;

            // Runs where ga returns 0 against the run's first entry are kept when two or more long
            // and moved down to write position j. Example: sorted points A A B C C C keep the two
            // A and three C nodes and drop B.
            if (l - k <= 1)   // not a duplicate
                continue;

            for ( ; k < l; k++, j++)
                if (j < k)
                    wk.nodebase[j] = wk.nodebase[k];
        }
        wk.ilnode = j; //new end of the node array
        k = wk.ilnode - wk.ifnode; // count of nodes
        // The closing point repeats the first, so a closed ring yields at least these two nodes.
        if (k < 2)   // we require 2 nodes
        {
            return (-2030);
        }

        Array.Sort<POLYNODE>(wk.nodebase, wk.ifnode, k, PolyNodeSorter2Inst);
        // After PolyNodeSorter2 the first node must be the ring's first point m and the last node
        // its last point i-1, else -2030.
        if (wk.nodebase[wk.ifnode].inode != m || wk.nodebase[wk.ilnode - 1].inode != i - 1)
        {
            return (-2030);
        }
        //> Separate rings
        if (k == 2 && wk.nodebase[wk.ifnode].inode == 0 && i >= n)
        {
            feat.area = 0;
            if (parse_only == 0)
            {
                return (ou(feat, 0, n - 1, 1));
            }
            return 0;
        }
        // A nonzero result from either path is returned before feat's points are touched.
        int tparamater = parse_only == 0 ? oq(feat, ref wk) : WriteRingPieces(feat, ref wk);
        if (tparamater != 0)
        {
            // Flating failed
            return tparamater;
        }
        if (i < n)
        {
            // Add delmiter if it is NOT a last polygon ring
            wk.feat.pt[wk.feat.numofpts].x = -1;
            wk.feat.pt[wk.feat.numofpts].y = 0;
            if (wk.feat.zpt != null) wk.feat.zpt[wk.feat.numofpts] = 0;
            // The delimiter matches the one JoinShells writes: (-1,0), z 0, m -1.
            if (wk.feat.mval != null) wk.feat.mval[wk.feat.numofpts] = -1;

            wk.feat.numofpts++;
        }
    }
    n = wk.feat.numofpts;
    
    // fk and mo are called with the count plus 12 only when alloc_size is smaller, and alloc_size
    // takes that value.
    if (feat.alloc_size < n)
    {
        n = n + 12;
        fk(ref feat.pt, n);
        if (feat.zpt != null)
        {
            mo(ref feat.zpt, n);
        }
        if (feat.mval != null)
        {
            mo(ref feat.mval, n);
        }
        feat.alloc_size = n;
    }
    // Copy result -> original feature
    n = wk.feat.numofpts - 1;
    if (parse_only != 0)
        area = 0;
    else
        area = wk.feat.area;
    feat.area = area;
    feat.numofpts = 0;
    os(wk.feat, 0, n, feat);

    return 0;
}
    
/// <summary>
/// Writes one ring's nodes, wk.nodebase[ifnode..ilnode-1], into wk.feat. With two nodes a single os
/// call spans the index range between them. Otherwise ot must return 0. Each ACTIVE, unused node is
/// paired with the next later OUT node at the same level whose point gives ga 0, and a missing
/// partner returns -2030.
/// </summary>
internal static int WriteRingPieces(
SgShapeRecord feat,
ref VERROT_WORKSPACE wk)
{
    int i, j, k, l, m, n;
    int e;
    
    // readability assitance
    SgShapeRecord feat_new = wk.feat;
    n = wk.ifnode;
    m = wk.ilnode - 1;
    if(m - n == 1)
    {
        // Only two nodes
        os(feat, wk.nodebase[n].inode, wk.nodebase[m].inode, feat_new);
        return 0;
    }

    e = ot(feat, ref wk);
    if(e != 0)
        return e;

    //> Flat
    for(j = n ; j < m; wk.nodebase[j].used = 1, j++)
    {
        while(j < m && ((wk.nodebase[j].type & (int)MARK.ACTIVE) == 0 || wk.nodebase[j].used == 1))j++;
        if(j >= m)break;

        for(k = j + 1; k <= m &&
            ((wk.nodebase[k].type & (int)MARK.OUT) == 0 ||
            wk.nodebase[k].level != wk.nodebase[j].level ||
            ga(ref feat.pt[wk.nodebase[j].inode],
            ref feat.pt[wk.nodebase[k].inode]) != 0);k++);
        if(k > m)
            return (-2030);

       // The start node's point is written once. Each later os call begins one past a node's
       // index, so shared node points are not repeated.
       os(feat, wk.nodebase[j].inode, wk.nodebase[j].inode, feat_new);
       for(i = j; i < k; )
       {
           e = os(feat, wk.nodebase[i].inode + 1, wk.nodebase[i + 1].inode, feat_new);
           if(e != 0)
            return e;
           i++;
           // Landing on an ACTIVE node before k jumps i to the next OUT node at the same level
           // with ga 0, skipping that nested section, which is written when the outer loop reaches
           // its node.
           while((wk.nodebase[i].type & (int)MARK.ACTIVE) != 0 && i < k)
           {
               for(l = i++; i < k &&
               ((wk.nodebase[i].type & (int)MARK.OUT) == 0 ||
               wk.nodebase[i].level != wk.nodebase[l].level ||
               ga(ref feat.pt[wk.nodebase[i].inode],
                ref feat.pt[wk.nodebase[l].inode]) != 0); i++);
           }
       }
    }
    return 0;
}
}
