/*
 * Supports a self-intersection pass over one feature's segments. OV_LDEX entries name points by
 * index into either the feature's points or ipstringbase, and OVDATA carries the arrays, counters
 * and feature specs shared by the pass. ovselflinetestdata.linetest compares two segments of pf,
 * sets vertex flags in markbase1, appends intersection records to ipbase and flags shells that
 * meet. The comparers order intersection records along their lines, OV_LDEX entries by their end
 * and middle points, OV_VECT values by vector and shells by area. Comparers that read points need
 * OVDATA set in their m field first.
 */
namespace SolriRo.clean;

using System;
using System.Collections.Generic;

internal struct OV_LDEX
{
    public byte a;
    public int ip1;
    public int ip2;
    public int imid;
    public int index;
    public byte type;
    public byte @is;
    public byte not;
    public int used;
    public int canned;
    public int sected;
    public int selfonly;
    public int notused;
    /// <summary>
    /// a selects the point source: 0 reads pf.feat.pt, 2 reads ipstringbase, and any other value
    /// returns a default point; p1, p2 and mid apply the same rule to ip1, ip2 and imid.
    /// </summary>
    public SgSimpleIntPoint pi(int i, OVDATA m)
    {
        SgSimpleIntPoint point = new();
        int kind = this.a;
        switch (kind)
        {
            case 0:
                point = m.pf.feat.pt[i];
                break;

            case 2:
                point = m.ipstringbase[i];
                break;
        }
        return point;
    }

    public SgSimpleIntPoint p1(OVDATA m)
    {
        SgSimpleIntPoint point = new();
        int kind = this.a;
        switch (kind)
        {
            case 0:
                point = m.pf.feat.pt[this.ip1];
                break;

            case 2:
                point = m.ipstringbase[this.ip1];
                break;
        }
        return point;
    }

    public SgSimpleIntPoint p2(OVDATA m)
    {
        SgSimpleIntPoint point = new();
        int kind = this.a;
        switch (kind)
        {
            case 0:
                point = m.pf.feat.pt[this.ip2];
                break;

            case 2:
                point = m.ipstringbase[this.ip2];
                break;
        }
        return point;
    }

    public SgSimpleIntPoint mid(OVDATA m)
    {
        SgSimpleIntPoint point = new();
        int kind = this.a;
        switch (kind)
        {
            case 0:
                point = m.pf.feat.pt[this.imid];
                break;

            case 2:
                point = m.ipstringbase[this.imid];
                break;
        }
        return point;
    }
}

internal class OVDATA
{
    /// <summary>
    /// Flag bytes per vertex of pf, indexed like pf.feat.pt; linetest ORs 1, 2 or 4 into them.
    /// </summary>
    public byte[] markbase1;
    public INTERSECTPOINT[] ipbase;
    /// <summary>
    /// Next free slot in ipbase; linetest writes each crossing as two records starting here and
    /// advances it by two.
    /// </summary>
    public int iintersect_point;
    public OV_LDEX[] ldexbase;
    public int ildextop;
    public SgSimpleIntPoint[] ipstringbase;
    public SE_SHELL[] shellbase;
    public int ishelltop;
    public SgSimpleIntPoint[] stringbase;
    public int touching;
    public SE_FEATURESPEC pf;
    public SE_FEATURESPEC workspec;

    /// <summary>
    /// Only the two feature specs are created here; every array stays null and every counter 0
    /// until the caller fills them.
    /// </summary>
    public OVDATA()
    {
        this.pf = new SE_FEATURESPEC();
        this.workspec = new SE_FEATURESPEC();
    }
}

internal class ovselflinetestdata : linetestdatabase
{
    public OVDATA m_ov;

    /// <summary>
    /// Both segments come from pf.feat.pt, chosen by compLine.iline1 and iline2, with ishell1 and
    /// ishell2 naming their shells. The result is always 0; findings go to markbase1, ipbase and
    /// the shells' sected and flag2 fields.
    /// </summary>
    public override int linetest(ref SE_COMPLINE compLine)
    {
        byte[] markbase;
        OVDATA data = this.m_ov;
        int touch;
        int hit;
        int mode;
        SgSimpleIntPoint point;
        SgSimpleIntPoint crossPoint;
        int secondShellIndex;
        int firstShellIndex;
        SgSimpleIntLine secondLine = new SgSimpleIntLine();
        SgSimpleIntLine firstLine = new SgSimpleIntLine();
        firstShellIndex = compLine.ishell1;
        secondShellIndex = compLine.ishell2;
        point = new SgSimpleIntPoint();
        crossPoint = new SgSimpleIntPoint();
        touch = 0;
        // The shells are taken by reference, so the sected and flag2 writes below change the
        // stored entries.
        ref SE_SHELL firstShell = ref this.m_ov.pf._shells[firstShellIndex];
        ref SE_SHELL secondShell = ref this.m_ov.pf._shells[secondShellIndex];
        Module.SgCreateSimpleIntLineFromIntPoints(ref firstLine, this.m_ov.pf.feat.pt, compLine.iline1);
        Module.SgCreateSimpleIntLineFromIntPoints(ref secondLine, this.m_ov.pf.feat.pt, compLine.iline2);
        markbase = data.markbase1;
        mode = 1;
        // Segments that are the same or share a vertex index are neighbours, not intersections:
        // iline1 5 and iline2 6 share vertex 6 and are skipped.
        if ((compLine.iline1 == compLine.iline2) || (compLine.iline1 == (compLine.iline2 + 1)) || ((compLine.iline1 + 1) == compLine.iline2) || ((compLine.iline1 + 1) == (compLine.iline2 + 1)))
        {
            return 0;
        }
        if (firstShellIndex == secondShellIndex)
        {
            // Within one shell, the segment starting at ifirst and the one ending at ilast meet at
            // the shell's ends, so they are skipped too; with ifirst 10 and ilast 20, segments 10
            // and 19 qualify.
            if (((compLine.iline1 == firstShell.ifirst) && ((compLine.iline2 + 1) == firstShell.ilast)) || ((compLine.iline2 == firstShell.ifirst) && ((compLine.iline1 + 1) == firstShell.ilast)))
            {
                return 0;
            }
        }
        // Touch bits follow the clip test, but each end of the first segment takes only one match,
        // with second.p1 checked first, so touch holds at most one of 1 or 2 plus one of 4 or 8.
        if ((firstLine.p1.x == secondLine.p1.x) && (firstLine.p1.y == secondLine.p1.y))
        {
            touch |= 1;
        }
        else if ((firstLine.p1.x == secondLine.p2.x) && (firstLine.p1.y == secondLine.p2.y))
        {
            touch |= 2;
        }
        if ((firstLine.p2.x == secondLine.p1.x) && (firstLine.p2.y == secondLine.p1.y))
        {
            touch |= 4;
        }
        else if ((firstLine.p2.x == secondLine.p2.x) && (firstLine.p2.y == secondLine.p2.y))
        {
            touch |= 8;
        }
        // flag2 is set only for a shell that was not already sected, so it marks shells newly
        // found to meet another segment.
        if (touch != 0)
        {
            if (firstShell.sected == 0)
            {
                firstShell.flag2 = 1;
            }
            if (secondShell.sected == 0)
            {
                secondShell.flag2 = 1;
            }
            secondShell.sected = 1;
            firstShell.sected = 1;
        }
        // A single shared end marks both vertices with 1. Touch 6, the second segment reversed,
        // marks both start vertices with 4, and touch 9, the same segment in the same direction,
        // marks them with 2; both cases stop there. Touch 5 and 10 fall through unmarked.
        switch (touch - 1)
        {
            case 0:
                markbase[compLine.iline1] = (byte) (markbase[compLine.iline1] | 1);
                markbase[compLine.iline2] = (byte) (markbase[compLine.iline2] | 1);
                break;

            case 1:
                markbase[compLine.iline1] = (byte) (markbase[compLine.iline1] | 1);
                markbase[compLine.iline2 + 1] = (byte) (markbase[compLine.iline2 + 1] | 1);
                break;

            case 3:
                markbase[compLine.iline1 + 1] = (byte) (markbase[compLine.iline1 + 1] | 1);
                markbase[compLine.iline2] = (byte) (markbase[compLine.iline2] | 1);
                break;

            case 5:
                markbase[compLine.iline1] = (byte) (markbase[compLine.iline1] | 4);
                markbase[compLine.iline2] = (byte) (markbase[compLine.iline2] | 4);
                return 0;

            case 7:
                markbase[compLine.iline1 + 1] = (byte) (markbase[compLine.iline1 + 1] | 1);
                markbase[compLine.iline2 + 1] = (byte) (markbase[compLine.iline2 + 1] | 1);
                break;

            case 8:
                markbase[compLine.iline1] = (byte) (markbase[compLine.iline1] | 2);
                markbase[compLine.iline2] = (byte) (markbase[compLine.iline2] | 2);
                return 0;
        }
        // Each end that touch has not already matched and that lies on the other segment goes to
        // bj with its own vertex index and the other segment. The masks 3, 12, 5 and 10 select the
        // bits tied to first.p1, first.p2, second.p1 and second.p2. hit keeps only the last bj
        // result.
        hit = 0;
        point = firstLine.p1;
        if (((touch & 3) == 0) && (Module.PointOnSegment(ref secondLine, ref point) != 0))
        {
            hit = Module.bj(ref point, compLine.iline1, ref secondLine, compLine.iline2, mode, data);
        }
        point = firstLine.p2;
        if (((touch & 12) == 0) && (Module.PointOnSegment(ref secondLine, ref point) != 0))
        {
            hit = Module.bj(ref point, compLine.iline1 + 1, ref secondLine, compLine.iline2, mode, data);
        }
        point = secondLine.p1;
        if (((touch & 5) == 0) && (Module.PointOnSegment(ref firstLine, ref point) != 0))
        {
            hit = Module.bj(ref point, compLine.iline2, ref firstLine, compLine.iline1, mode, data);
        }
        point = secondLine.p2;
        if (((touch & 10) == 0) && (Module.PointOnSegment(ref firstLine, ref point) != 0))
        {
            hit = Module.bj(ref point, compLine.iline2 + 1, ref firstLine, compLine.iline1, mode, data);
        }
        // A plain crossing is sought only when no endpoint contact was found.
        if ((hit == 0) && (touch == 0))
        {
            ZLINE firstZLine = new ZLINE();
            ZLINE secondZLine = new ZLINE();
            Module.dw(ref firstZLine, ref firstLine);
            Module.dw(ref secondZLine, ref secondLine);
            hit = Module.dx(ref firstZLine, ref secondZLine, ref crossPoint);
            // A crossing is stored twice, once from each segment's start with that segment's
            // index, so ovSorter can order it along both segments; ipbase needs two free slots.
            if (hit == 1)
            {
                data.ipbase[data.iintersect_point].frompt = firstLine.p1;
                data.ipbase[data.iintersect_point].ifrompt = compLine.iline1;
                data.ipbase[data.iintersect_point].ip = crossPoint;
                data.iintersect_point++;
                data.ipbase[data.iintersect_point].frompt = secondLine.p1;
                data.ipbase[data.iintersect_point].ifrompt = compLine.iline2;
                data.ipbase[data.iintersect_point].ip = crossPoint;
                data.iintersect_point++;
            }
            else
            {
                hit = 0;
            }
        }
        if (hit != 0)
        {
            if (firstShell.sected == 0)
            {
                firstShell.flag2 = 1;
            }
            if (secondShell.sected == 0)
            {
                secondShell.flag2 = 1;
            }
            secondShell.sected = 1;
            firstShell.sected = 1;
        }
        return 0;
    }
}

/// <summary>
/// Orders intersection records by source line index, then by squared distance of the point from its
/// line's start; records with the same point compare equal.
/// </summary>
internal class ovSorter : IComparer<INTERSECTPOINT>
{
    public virtual int Compare(INTERSECTPOINT a, INTERSECTPOINT b)
    {
        int result;
        if (a.ifrompt != b.ifrompt)
        {
            result = (a.ifrompt > b.ifrompt) ? 1 : -1;
        }
        else if ((a.ip.x == b.ip.x) && (a.ip.y == b.ip.y))
        {
            result = 0;
        }
        else
        {
            double dy;
            double dx = a.ip.x - a.frompt.x;
            dy = a.ip.y - a.frompt.y;
            // A point at (6,8) from start (3,4) scores 25; the nearer point sorts first.
            double distanceA = (dx * dx) + (dy * dy);
            dx = b.ip.x - b.frompt.x;
            dy = b.ip.y - b.frompt.y;
            double distanceB = (dx * dx) + (dy * dy);
            if (distanceA != distanceB)
            {
                result = (distanceA > distanceB) ? 1 : -1;
            }
            else
            {
                result = 0;
            }
        }
        return result;
    }
}

/// <summary>
/// Sorts OV_LDEX entries by p1, then p2, then mid, each compared on x before y; m must be set
/// before use. With p1 (2,5) against (2,7), x ties and 5 &lt; 7 gives -1.
/// </summary>
internal class ovLfcomp : IComparer<OV_LDEX>
{
    public OVDATA m;

    public virtual int Compare(OV_LDEX a, OV_LDEX b)
    {
        int result;
        SgSimpleIntPoint pointA = a.p1(this.m);
        SgSimpleIntPoint pointB = b.p1(this.m);
        if (pointA.x != pointB.x)
        {
            pointA = a.p1(this.m);
            pointB = b.p1(this.m);
            result = (pointA.x > pointB.x) ? 1 : -1;
            return result;
        }
        pointA = a.p1(this.m);
        pointB = b.p1(this.m);
        if (pointA.y != pointB.y)
        {
            pointA = a.p1(this.m);
            pointB = b.p1(this.m);
            result = (pointA.y > pointB.y) ? 1 : -1;
            return result;
        }
        pointA = a.p2(this.m);
        pointB = b.p2(this.m);
        if (pointA.x != pointB.x)
        {
            pointA = a.p2(this.m);
            pointB = b.p2(this.m);
            result = (pointA.x > pointB.x) ? 1 : -1;
            return result;
        }
        pointA = a.p2(this.m);
        pointB = b.p2(this.m);
        if (pointA.y != pointB.y)
        {
            pointA = a.p2(this.m);
            pointB = b.p2(this.m);
            result = (pointA.y > pointB.y) ? 1 : -1;
            return result;
        }
        pointA = a.mid(this.m);
        pointB = b.mid(this.m);
        if (pointA.x != pointB.x)
        {
            pointA = a.mid(this.m);
            pointB = b.mid(this.m);
            result = (pointA.x > pointB.x) ? 1 : -1;
            return result;
        }
        pointA = a.mid(this.m);
        pointB = b.mid(this.m);
        if (pointA.y != pointB.y)
        {
            pointA = a.mid(this.m);
            pointB = b.mid(this.m);
            result = (pointA.y > pointB.y) ? 1 : -1;
            return result;
        }
        result = 0;
        return result;
    }
}

/// <summary>
/// Uses the same ordering as ovLfcomp but is led by p2, then p1, then mid, so entries group by
/// their end point.
/// </summary>
internal class ovLbcomp : IComparer<OV_LDEX>
{
    public OVDATA m;

    public virtual int Compare(OV_LDEX a, OV_LDEX b)
    {
        int result;
        SgSimpleIntPoint pointA = a.p2(this.m);
        SgSimpleIntPoint pointB = b.p2(this.m);
        if (pointA.x != pointB.x)
        {
            pointA = a.p2(this.m);
            pointB = b.p2(this.m);
            result = (pointA.x > pointB.x) ? 1 : -1;
            return result;
        }
        pointA = a.p2(this.m);
        pointB = b.p2(this.m);
        if (pointA.y != pointB.y)
        {
            pointA = a.p2(this.m);
            pointB = b.p2(this.m);
            result = (pointA.y > pointB.y) ? 1 : -1;
            return result;
        }
        pointA = a.p1(this.m);
        pointB = b.p1(this.m);
        if (pointA.x != pointB.x)
        {
            pointA = a.p1(this.m);
            pointB = b.p1(this.m);
            result = (pointA.x > pointB.x) ? 1 : -1;
            return result;
        }
        pointA = a.p1(this.m);
        pointB = b.p1(this.m);
        if (pointA.y != pointB.y)
        {
            pointA = a.p1(this.m);
            pointB = b.p1(this.m);
            result = (pointA.y > pointB.y) ? 1 : -1;
            return result;
        }
        pointA = a.mid(this.m);
        pointB = b.mid(this.m);
        if (pointA.x != pointB.x)
        {
            pointA = a.mid(this.m);
            pointB = b.mid(this.m);
            result = (pointA.x > pointB.x) ? 1 : -1;
            return result;
        }
        pointA = a.mid(this.m);
        pointB = b.mid(this.m);
        if (pointA.y != pointB.y)
        {
            pointA = a.mid(this.m);
            pointB = b.mid(this.m);
            result = (pointA.y > pointB.y) ? 1 : -1;
            return result;
        }
        result = 0;
        return result;
    }
}

/// <summary>
/// Sorts by vector in descending order: vector 3 against 1 returns -1, so 3 comes first; equal
/// vectors tie.
/// </summary>
internal class ovVcomp : IComparer<OV_VECT>
{
    public virtual int Compare(OV_VECT a, OV_VECT b)
    {
        int result;
        if (a.vector != b.vector)
        {
            result = (a.vector > b.vector) ? -1 : 1;
        }
        else
        {
            result = 0;
        }
        return result;
    }
}

/// <summary>
/// Sorts shells by ascending absolute area; on equal size the larger signed area comes first, so
/// area 5 sorts before -5, and only identical areas tie.
/// </summary>
internal class ovArabscomp : IComparer<SE_SHELL>
{
    public virtual int Compare(SE_SHELL a, SE_SHELL b)
    {
        int result;
        double absA = Math.Abs(a.area);
        double absB = Math.Abs(b.area);
        if (absA > absB)
        {
            result = 1;
        }
        else if (absA < absB)
        {
            result = -1;
        }
        else if (a.area < b.area)
        {
            result = 1;
        }
        else
        {
            result = (a.area > b.area) ? -1 : 0;
        }
        return result;
    }
}
