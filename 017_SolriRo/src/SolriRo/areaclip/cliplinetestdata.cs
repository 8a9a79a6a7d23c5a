/*
 * Tests one segment of the pf feature against one segment of an sf shell and records how they meet
 * in the CLIPINFO held in m_ci, which must be set before the call and gathers results over many
 * calls. Matching ends become touch bits, and sf vertices are flagged in flagbase (iline2 for
 * sf.p1, iline2 + 1 for sf.p2). Contact points are appended to ipbase at iintersect_point, which
 * advances per record, and the sf shell is marked sected on any contact. linetest always returns
 * 0.
 */
namespace SolriRo.areaclip;


internal class cliplinetestdata : linetestdatabase
{
    public CLIPINFO m_ci;

    public override int linetest(ref SE_COMPLINE compLine)
    {
        CLIPINFO clip = this.m_ci;
        int result;
        int touch;
        int crossed;
        SgSimpleIntPoint point;
        SgSimpleIntPoint crossPoint;
        int shellIndex;
        SgIntPoint converted;
        SgSimpleIntLine sfLine = new SgSimpleIntLine();
        SgSimpleIntLine pfLine = new SgSimpleIntLine();
        shellIndex = compLine.ishell2;
        point = new SgSimpleIntPoint();
        crossPoint = new SgSimpleIntPoint();
        touch = 0;
        int ends = 0;
        int hits = 0;
        crossed = 0;
        Module.SgCreateSimpleIntLineFromIntPoints(ref pfLine, clip.pf.feat.pt, compLine.iline1);
        Module.SgCreateSimpleIntLineFromIntPoints(ref sfLine, clip.sf.feat.pt, compLine.iline2);
        // ipbase must have a free slot at iintersect_point; its m is preset to -1 before any
        // record goes there.
        clip.ipbase[clip.iintersect_point].ip.m = -1L;
        // Touch bits are 1 for pf.p1 = sf.p1, 2 for pf.p1 = sf.p2, 4 for pf.p2 = sf.p1 and 8 for
        // pf.p2 = sf.p2; all four are tested, so one pf end can match both sf ends.
        if ((pfLine.p1.x == sfLine.p1.x) && (pfLine.p1.y == sfLine.p1.y))
        {
            touch |= 1;
        }
        if ((pfLine.p1.x == sfLine.p2.x) && (pfLine.p1.y == sfLine.p2.y))
        {
            touch |= 2;
        }
        if ((pfLine.p2.x == sfLine.p1.x) && (pfLine.p2.y == sfLine.p1.y))
        {
            touch |= 4;
        }
        if ((pfLine.p2.x == sfLine.p2.x) && (pfLine.p2.y == sfLine.p2.y))
        {
            touch |= 8;
        }
        if (touch != 0)
        {
            clip.sf._shells[shellIndex].sected = 1;
        }
        // Touch 1 or 4 marks the sf start vertex with 1, and touch 2 or 8 marks the sf end vertex
        // with 1. Touch 3, 6, 9 or 12, where both sf ends are matched, marks the sf segment with 2
        // and stops. Other values, such as 5, fall through unmarked.
        switch (touch - 1)
        {
            case 0:
            case 3:
                clip.flagbase[compLine.iline2] = (byte)(clip.flagbase[compLine.iline2] | 1);
                break;

            case 1:
            case 7:
                clip.flagbase[compLine.iline2 + 1] = (byte)(clip.flagbase[compLine.iline2 + 1] | 1);
                break;

            case 2:
            case 5:
            case 8:
            case 11:
                clip.flagbase[compLine.iline2] = (byte)(clip.flagbase[compLine.iline2] | 2);
                return 0;
        }
        point = sfLine.p1;
        // Bit 1 of ends means sf.p1 lies on pf, either by matching a pf end (touch bits 1 or 4) or
        // by PointOnSegment; only the PointOnSegment route adds a vertex mark here.
        if ((touch & 5) != 0)
        {
            ends |= 1;
        }
        else if (Module.PointOnSegment(ref pfLine, ref point) != 0)
        {
            ends |= 1;
            clip.flagbase[compLine.iline2] = (byte)(clip.flagbase[compLine.iline2] | 1);
        }
        point = sfLine.p2;
        if ((touch & 10) != 0)
        {
            ends |= 2;
        }
        else if (Module.PointOnSegment(ref pfLine, ref point) != 0)
        {
            ends |= 2;
            clip.flagbase[compLine.iline2 + 1] = (byte)(clip.flagbase[compLine.iline2 + 1] | 1);
        }
        // Both sf ends on pf means the whole sf segment lies along pf, so it is marked 2 and no
        // point is recorded.
        if (ends == 3)
        {
            clip.flagbase[compLine.iline2] = (byte)(clip.flagbase[compLine.iline2] | 2);
            result = 0;
        }
        else
        {
            point = pfLine.p1;
            // pf.p1 is recorded when it lies on sf without matching either sf end; the record
            // starts from sf.p1 under index iline2, so the sorter can order it along sf.
            if (((touch & 3) == 0) && (Module.PointOnSegment(ref sfLine, ref point) != 0))
            {
                clip.ipbase[clip.iintersect_point].frompt = sfLine.p1;
                clip.ipbase[clip.iintersect_point].ifrompt = compLine.iline2;
                converted = point.op_Implicit();
                clip.ipbase[clip.iintersect_point].ip = converted;
                // If only sf.p2 lies on pf, the record gets flag 2; if only sf.p1 does, the sf
                // segment gets 2 instead; with neither end on pf, the record gets flag 1.
                if (ends == 2)
                {
                    clip.ipbase[clip.iintersect_point].flag = (byte)(clip.ipbase[clip.iintersect_point].flag | 2);
                }
                else if (ends == 1)
                {
                    clip.flagbase[compLine.iline2] = (byte)(clip.flagbase[compLine.iline2] | 2);
                }
                else
                {
                    clip.ipbase[clip.iintersect_point].flag = (byte)(clip.ipbase[clip.iintersect_point].flag | 1);
                }
                clip.iintersect_point++;
                hits |= 1;
            }
            point = pfLine.p2;
            if (((touch & 12) == 0) && (Module.PointOnSegment(ref sfLine, ref point) != 0))
            {
                clip.ipbase[clip.iintersect_point].frompt = sfLine.p1;
                clip.ipbase[clip.iintersect_point].ifrompt = compLine.iline2;
                converted = point.op_Implicit();
                clip.ipbase[clip.iintersect_point].ip = converted;
                if (ends == 2)
                {
                    clip.ipbase[clip.iintersect_point].flag = (byte)(clip.ipbase[clip.iintersect_point].flag | 2);
                }
                else if (ends == 1)
                {
                    clip.flagbase[compLine.iline2] = (byte)(clip.flagbase[compLine.iline2] | 2);
                }
                else
                {
                    clip.ipbase[clip.iintersect_point].flag = (byte)(clip.ipbase[clip.iintersect_point].flag | 1);
                }
                // When both pf ends landed on sf, the one nearer sf.p1 gets flag 2: with sf.p1
                // (0,0), pf.p1 (1,0) and pf.p2 (3,0), 1 < 9, so the earlier record is flagged.
                if (hits != 0)
                {
                    double dy;
                    double dx = sfLine.p1.x - pfLine.p1.x;
                    dy = sfLine.p1.y - pfLine.p1.y;
                    double firstDistance = (dx * dx) + (dy * dy);
                    dx = sfLine.p1.x - point.x;
                    dy = sfLine.p1.y - point.y;
                    if (firstDistance < ((dx * dx) + (dy * dy)))
                    {
                        clip.ipbase[clip.iintersect_point - 1].flag = (byte)(clip.ipbase[clip.iintersect_point - 1].flag | 2);
                    }
                    else
                    {
                        clip.ipbase[clip.iintersect_point].flag = (byte)(clip.ipbase[clip.iintersect_point].flag | 2);
                    }
                }
                clip.iintersect_point++;
                hits |= 2;
            }
            // ends and hits are folded into touch, so the crossing test below runs only when the
            // segments share no point at all.
            touch = touch | ends | hits;
            if (touch == 0)
            {
                ZLINE pfZLine = new ZLINE();
                ZLINE sfZLine = new ZLINE();
                Module.dw(ref pfZLine, ref pfLine);
                Module.dw(ref sfZLine, ref sfLine);
                crossed = Module.dx(ref pfZLine, ref sfZLine, ref crossPoint);
                // A return of 1 from dx stores crossPoint as a flag-1 record; any other value is
                // reset to 0, so it cannot mark the shell below.
                if (crossed == 1)
                {
                    clip.ipbase[clip.iintersect_point].frompt = sfLine.p1;
                    clip.ipbase[clip.iintersect_point].ifrompt = compLine.iline2;
                    converted = crossPoint.op_Implicit();
                    clip.ipbase[clip.iintersect_point].ip = converted;
                    clip.ipbase[clip.iintersect_point].flag = (byte)(clip.ipbase[clip.iintersect_point].flag | 1);
                    clip.iintersect_point++;
                }
                else
                {
                    crossed = 0;
                }
            }
            if ((crossed != 0) || (touch != 0))
            {
                clip.sf._shells[shellIndex].sected = 1;
            }
            result = 0;
        }
        return result;
    }
}
